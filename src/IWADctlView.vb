''' <summary>
''' The Model-command port through which an observer can monitor and update
''' the observed object.
''' </summary>

Public Interface IWADctlView

    ''' <summary>
    ''' Die View hat ein Modell
    ''' </summary>
    ''' <value>Der Webtemplate, das die View anzeigt</value>
    ''' <returns>Der eingestellte Webtemplate</returns>
    ''' <remarks>Wenn modelless gearbeitet wird, dann ist legal Nothing 
    ''' als zugewiesener wert zugelassen. Bei einer Model-View hat die View
    ''' immer ein Modell.</remarks>
    Property MyTemplate() As Webtemplate

    ''' <summary>
    ''' Is called when the Model is initialized and ready for use
    ''' </summary>
    ''' <remarks>see Close</remarks>
    Sub Init()

    ''' <summary>
    ''' Is called when the Model is about to go of and the view should, too.
    ''' </summary>
    ''' <remarks>see Init()</remarks>
    Sub Close()

End Interface
