Imports System.Xml

Imports com.sap.bi.et.wad.WADConst
Imports com.sap.bi.et.wad.WADSnapShots
Imports com.sap.bi.et.common.BExXMLServices
Imports WADLowLevelServices

''' <summary>
''' Holds one item library's key collection, names and new/modified flags. It raises events so a
''' host can refresh.
''' </summary>
Public Class WebItemLib35
    '=====================================================
    ' Section VARIABLES
    '=====================================================
    ''' <summary> This Event is triggered when functionally the webtemplate changes in some way. It cann also refresh the
    '''           continaer interface of the Template.
    ''' </summary>
    ''' <param name="Sender">The object which rise the Event</param>
    ''' <remarks>The event gives the Hosting WebComponent the chance to update its interface (refresh)</remarks>
    Public Event TemplateChanged(ByVal Sender As WebTemplate)

    Public Sub RaiseEventLibraryChanged()
        RaiseEvent LibraryChanged(Me)
    End Sub

    Public Event LibraryChanged(ByVal iWEbItemLib As WebItemLib35)

    Public Function WriteToFile(ByVal fn As String) As Boolean
    End Function
    ''' <summary>
    ''' Raises LibraryChanged. TemplateChanged is never raised anywhere in this class.
    ''' </summary>
    Public Function NotifyTemplateChanged()
        RaiseEvent LibraryChanged(Me)

    End Function

    '''<summary>Item lib class contains items from the same library</summary>
    '''<param name="iController">Reference to the current controller</param>
    Public Sub New(ByVal iController As UDController)
        MyBase.New()
        Initialize()


    End Sub


    '=====================================================
    ' Section ITEMS
    '=====================================================


    ' Section ITEMS>ITEMCOLL
    ' Purpose: provide a collection of ItemNames contained in this Template
    '           for faster access via Item name
    '   Question: how can we translate this to a language dependent contained in the string?
    Private mCollection As Microsoft.VisualBasic.Collection
    ''' <summary>
    ''' Returns the live collection, not a copy. Adding keys through it makes IsInitial False.
    ''' </summary>
    Public ReadOnly Property ItemKeys() As Microsoft.VisualBasic.Collection
        Get
            ItemKeys = mCollection
        End Get
    End Property

    ' Section ITEMS>ITEMNAME
    ' Purpose: unique identifier of the web template item in the WebTemplate.xml
    '   it may equal the web template item id but normally is another literal
    '   Naming convention
    '     Name = Text _ Number
    '   The "Text" can (and should be used) multiple times in one template
    ' read-only, derived from IWEbRenderer
    Protected oTechName As String
    Public Property TechName() As String
        Get
            TechName = oTechName
        End Get
        Set(ByVal Value As String)
            oTechName = Value
        End Set
    End Property
    ' modifiable, derived from IWebItem
    Protected oText As String
    Public Property Text() As String
        Get
            Text = oText
        End Get
        Set(ByVal Value As String)
            oText = Value
        End Set
    End Property
    '
    ' read-only, taken from underlying DOM
    ' Note: The links from the underlying DOM may be recovered by a master DOM
    '   => all nodes are at least reachable by oMasterDOM.SelectSingleNode("//item[@name='<..>']")
    '   or by a reference to the web template etc.
    ' read-only, derived from IWEbRenderer
    Protected oDocumentHTML As String
    Public ReadOnly Property DocumentHTML() As String
        Get
        End Get
    End Property

    ' Section ITEMS>IID
    '   you must use this ID as otItem function parameter in webTemplate.ot methods
    '   (i.e. the custom controls and the presentation server creates this unique identifier)
    ' read only, derived from IWEbRenderer
    Protected oIID As String ' Identifier of the Divs for the custom control (i.e. the custom controls and the presentation server sets it)
    Public ReadOnly Property IID() As String
        Get
            IID = oIID
        End Get
    End Property

    ' Section IS NEW
    ' Purpose: tell whether an item is a newly inserted (and not yet saved) item
    '          or an item already exists in DB (hence can be updated)
    Protected oIsNew As Boolean
    Public Property IsNew() As Boolean
        Get
            IsNew = oIsNew
        End Get
        Set(ByVal Value As Boolean)
            oIsNew = Value
        End Set
    End Property
    Protected oIsModified As Boolean
    ' compile position info: Modified items may be serialized immediately
    ' other items are serialized on demand only
    Public Property IsModified() As Boolean
        Get
            IsModified = oIsModified
        End Get
        Set(ByVal Value As Boolean)
            oIsModified = Value
        End Set
    End Property

    '=====================================================
    ' Section DOM
    '=====================================================
    ' Section DOM>ISITEMLIB
    ' Q&D info field set after reading the document type
    ' Purpose: Tell weather DOM is a White Underlying Document or a Template
    ' default template
    Protected oIsItemLib As Boolean
    ''' <summary>
    ''' Always returns True for this class.
    ''' </summary>
    Public ReadOnly Property IsItemLib() As Boolean
        Get
            IsItemLib = True
        End Get
    End Property

    Private TemplateHistory As BExXMLDocHistory


    '=====================================================
    ' Section BLOB
    '=====================================================
    ' Main function to save in case of 3x version
    ' One entry point for automatic and explicit save
    ' Automatic save happens only for modified objects
    '''<summary>Save this ItemLib Object in blob tables on backend side</summary>
    '''<param name="itBlobInfo">Blob Info Table</param>
    '''<param name="itBlobData">Blob Data Table</param>
    '''<remarks></remarks>
    Public Sub CreateBlobFromTables(ByVal itBlobInfo As Object, _
                                    ByVal itBlobData As Object)

        ' CType throws InvalidCastException unless the arguments are the RSZW blob table types
        ' or Nothing.
        ChartBlobInfo3x.WADBackendServicesChart35.CreateBlobFromTables(Me, _
                                                                    Nothing, _
                                                                    CType(itBlobInfo, Communication.RZX2.RSZW_BLOBINFOTable), _
                                                                    CType(itBlobData, Communication.RZX2.RSZW_BLOBDATATable))


    End Sub


    Public Function ToBeSaved() As Boolean

        ' Modified items are always saved. New ones are saved only when they hold something,
        ' e.g. a new item with no keys, no tech name and no modification gives False. And and
        ' Or evaluate both sides, so IsInitial is always computed.
        ToBeSaved = ((IsNew And Not IsInitial) Or IsModified)


    End Function

    ' overwrites the empty standard constructor 
    '   Sets the technical name and the default name
    '   (this should happen before adding again to the template!)
    Public Sub Initialize()

        ' Replaces the key collection, so references obtained earlier through ItemKeys no
        ' longer reflect this object. TechName is left unchanged.
        Text = ""
        IsNew = False
        IsModified = False
        mCollection = New Microsoft.VisualBasic.Collection

    End Sub
    ' check weather this template is totally empty
    ' just to be equal to an empty template
    ' cross/jump links which reference to this template will be lost!!
    Public ReadOnly Property IsInitial() As Boolean
        Get
            ' Text is not considered. Len returns 0 for both Nothing and an empty TechName.
            IsInitial = (mCollection Is Nothing Or mCollection.Count = 0) And _
                        Len(TechName) = 0 And _
                        Not IsModified
        End Get
    End Property

    Public Function TechText() As String
        ' Text Sales with TechName LIB1 gives Sales [LIB1]. Empty Text gives the tech name
        ' alone, and both empty give an empty string.
        If Len(Text) > 0 Then
            TechText = Text
            If Len(TechName) > 0 Then
                TechText = TechText + " [" + TechName + "]"
            End If
        Else
            TechText = TechName
        End If
    End Function
    '=====================================================
    ' Section ITEM TAGS
    '=====================================================

    ' Purpose: retrieve the DOM weitag element via its Name
    Public Function FindItemTagByName(ByVal iName As String) As XmlElement
        If mCollection.Contains(iName) Then Return CType(mCollection(iName), XmlElement)
    End Function

    '=====================================================
    ' Section PARAMETERSET (BI-Report)
    '=====================================================
    ''' <summary> This Event is raised when the web template is triggring a change on the parameterset (bapi-data).
    '''           It can happen that the parameterset contains api data which is new or changed
    ''' </summary>
    ''' <param name="sender">The object which rises the Event</param>
    ''' <remarks>Similar to SAP provided insofar that it contains a BExXMLDoc() DOM but it contains custom
    '''          application meta data e.g. a bapi command XML</remarks>
    Public Event UpdateParameterset(ByVal sender As Object, ByVal iNewPS As com.sap.bi.et.common.BExXMLServices.BExXMLDoc)

    ''' <summary>This method can be called to raise the UpdateParameterset() event explicitly</summary>
    ''' <param name="iNewPS">the new parameterset</param>
    ''' <remarks>Update Parameter set Event is forwarded to container</remarks>
    Sub RaiseEventUpdateParameterset(ByVal iNewPS As com.sap.bi.et.common.BExXMLServices.BExXMLDoc)
        ' The sender is always this library instance.
        RaiseEvent UpdateParameterset(Me, iNewPS)
    End Sub

    '------------------------------------------------
    ' Section GLBs
    '   pass back the value e.g. required by a function
    '   pass value to true, false, to visible, to default state etc...
    ' Only important for output ctrls!!!
    '------------------------------------------------
    Dim mDelegORCB As IWebTemplate.DelegObtainRepresentationCallback

    '   visibility GLB's
    Public WriteOnly Property ObtainRepresentationCallBackAT() As IWebTemplate.DelegObtainRepresentationCallback
        Set(ByVal Value As IWebTemplate.DelegObtainRepresentationCallback)
            mDelegORCB = Value
        End Set
    End Property
    Public Function ObtainTrueState() As Boolean
        ' The callback must be set first, since there is no Nothing check here, unlike in
        ' ObtainRepresentationAT.
        Return mDelegORCB.Invoke(True)
    End Function
    '   immediate appearance outsid of an RAD
    Public Function ObtainRepresentationAT(ByVal iTrue As Boolean) As Boolean
        ' Without a callback, the function returns False, its default Boolean value.
        If Not mDelegORCB Is Nothing Then
            Return mDelegORCB.Invoke(iTrue)
        End If
    End Function


End Class
