' Lets a controller be called on renamed and newly announced data providers and items. Renames
' pass both technical names and whether references should be aligned.
Imports System.Xml
Public Interface IWebTemplateControllerCalls

    Sub RenameDataprovider(ByVal iDPNode As XmlElement, ByVal iNewTechName As String, ByVal iOldTechName As String, ByVal iAlignReferences As Boolean)

    Sub AnnounceNewDataprovider(ByVal iDPNode As XmlElement)

    Sub RenameItem(ByVal iDPNode As XmlElement, ByVal iNewTechName As String, ByVal iOldTechName As String, ByVal iAlignReferences As Boolean)

    Sub AnnounceNewItem(ByVal iDPNode As XmlElement)

End Interface
