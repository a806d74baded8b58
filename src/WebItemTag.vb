Imports System.Xml

Imports com.sap.bi.et.wad.WADServices
Imports com.sap.bi.et.wad.WADSnapShots
Imports com.sap.bi.et.wad.WADConst
Imports com.sap.bi.et.common.BExXMLServices
Imports com.sap.bi.et.common.BExCommon.BExCommonConst
Imports com.sap.bi.et.common.BExCommon.XML_Token
Imports com.sap.bi.et.common.appl

''' <summary>
''' Only a very thin interface to IWebRenderer is .
''' </summary>
''' <remarks>There are more functions in the Web item library
''' which are of no interest to WebTemplate and therefore are not
''' visible outside of this module</remarks>
Public Class WebItemTag

    '=====================================================
    ' Section VARIABLES
    '=====================================================

    ' The weitag DOM element always is attached to a template
    Protected oTemplate As IWebTemplate

    ' The weitag DOM element may contain one or more data blocks
    '   defined inside <bi:data property_type=...> tags.
    ' The data properties name their data providers by a reference
    '   %...% notation. After expansion/resolution of this reference
    '   the following collection holds data provider names
    Protected oTargetDataProvs As Collection

    '=====================================================
    ' Section CLASS FUNCTIONS
    '=====================================================
    Public Shared Function ItemTagEquals(ByVal iA As XmlElement, ByVal iB As XmlElement) As Boolean
        ' Two tags count as equal only when both exist, belong to the very same document
        ' object and carry the same name attribute. Equal names in different documents give
        ' False, and Nothing on either side gives False rather than throwing.
        If iA IsNot Nothing AndAlso iB IsNot Nothing AndAlso iA.OwnerDocument Is iB.OwnerDocument AndAlso (WebItemTag.Name(iA) = WebItemTag.Name(iB)) Then
            ItemTagEquals = True
        Else
            ItemTagEquals = False
        End If
    End Function

    '=====================================================
    ' Section DOM manipulation of weitag DOM node
    ' All functions take a weitag-DOM node as initial parameter
    '=====================================================
    ' Prevent class from being instantiated.
    Private Sub New()
    End Sub

    ' Section item data type
    Public Shared ReadOnly Property ItemTypeName(ByVal iItemNode As XmlElement) As String
        Get
            ItemTypeName = GetItemTypeName(iItemNode)
        End Get
    End Property

    ' Section LINK TO LIBRARY
    ' get the data provider node (as parameter) for the given item
    ' if no such node exists yet, create one
    Public Shared ReadOnly Property DPNameNode(ByVal iItemNode As XmlElement) As XmlElement
        Get
            ' Looks only at direct bi:param children of the item, so a DATA_PROVIDER_REF param
            ' nested deeper is not found.
            DPNameNode = iItemNode.SelectSingleNode("./bi:param[@name='DATA_PROVIDER_REF']", BINamespaceManager.xmlnsmgr)
            If DPNameNode IsNot Nothing Then
                Exit Property
            Else
                ' When the param is missing, one is requested with the value %NV%, and the
                ' node is then looked up again so the caller gets the element the item now
                ' holds. Reading this property can therefore change the document.
                DPNameNode = WADsBIXDoc.CreateOverwriteParam(iItemNode, "DATA_PROVIDER_REF", "%NV%", Nothing)
                DPNameNode = iItemNode.SelectSingleNode("./bi:param[@name='DATA_PROVIDER_REF']", BINamespaceManager.xmlnsmgr)
            End If
        End Get
    End Property

    '''<summary>Get the item name (unique identifier) of the web item
    '''    (Note: the item refers to a library web item; "name" is unique inside an XMLDocument
    '''      Possible key functions: Name vs. ItemName; Name vs. ID...)
    '''    Note: the "Name" property is meaningful for both: WebTemplate items and WebItems
    ''' </summary>
    Public Shared Property Name(ByVal iItemNode As XmlElement) As String
        Get
            ' GetAttribute returns an empty string, not Nothing, when the item has no name
            ' attribute.
            Name = iItemNode.GetAttribute("name")
        End Get
        Set(ByVal Value As String)
            iItemNode.SetAttribute("name", Value)
        End Set
    End Property

    '''<summary>Reference to the web item library entry for the current item
    '''    (unique identifier via web item library; an XMLDocument may consist of content
    '''    from different web item libraries; in principle the web item library could
    '''    be defined for each item/XMLDOM; normally only the default web item library
    '''    is used for the whole web template
    '''</summary>
    Public Shared Property LibItem(ByVal iItemNode As XmlElement) As XmlElement
        Get
            ' A missing webitem attribute and a tech name the library factory does not know
            ' both give Nothing.
            If iItemNode.HasAttribute("webitem") Then
                Dim rWebLibItem As WebLibItem = WebLibItemFactory.FindWebLibItemByTechName((iItemNode.GetAttribute("webitem")))
                If rWebLibItem Is Nothing Then
                    Return Nothing
                Else
                    Return rWebLibItem.pNode
                End If
            Else
                Return Nothing
            End If
        End Get
        Set(ByVal Value As XmlElement)
            If Value Is Nothing Then
                iItemNode.RemoveAttribute("webitem")
            Else
                ' The setter stores the library element's name attribute, which the getter
                ' looks up again as a tech name. Setting Nothing removes the link entirely.
                iItemNode.SetAttribute("webitem", Value.GetAttribute("name"))
            End If
        End Set
    End Property


    ' Check whether its library item based
    Public Shared ReadOnly Property hasLibItem(ByVal iItemNode As XmlElement) As Boolean
        Get
            ' Runs the full library lookup on every call.
            Return Not (LibItem(iItemNode) Is Nothing)
        End Get
    End Property

    ' Attach Chart Blob to this item tag
    Public Shared Property ChartBlob(ByVal iItemNode As XmlElement) As IChartBlobInfo3x
        Get
            ' Always returns Nothing, and the setter discards its value.
            Return Nothing
        End Get
        Set(ByVal value As IChartBlobInfo3x)
            ' really obsolte!
        End Set
    End Property


    ' Section TEMPLATE
    ' Purpose: set/get the WebTemplate object behind the HTML item
    Public Property Template() As IWebTemplate
        Get
            Return oTemplate
        End Get
        Set(ByVal Value As IWebTemplate)
            oTemplate = Value
        End Set
    End Property
    ' Just a helper function...
    Public Shared ReadOnly Property Template(ByVal iItemNode As XmlElement) As IWebTemplate
        Get
            ' Resolved from the item's owner document on each call. It is independent of the
            ' instance Template property, which only returns what was set.
            Return WebTemplateFactory.FindTemplateByOwnerDocument(iItemNode.OwnerDocument)
        End Get
    End Property

    ' Section TARGETDATAPROVS
    ' Purpose: holds a collection of data providers which are affected by a click on this web item
    ' It is defined by the data property <param name="DATA_BINDING"> in the web item library
    Private Property TargetDataProvs() As Collection

        Get
            Return oTargetDataProvs
        End Get
        Set(ByVal Value As Collection)
            oTargetDataProvs = Value
        End Set
    End Property

    ' Section DATAPROV
    '   <bi:param name="DATA_PROVIDER_REF" value="..."> property holds a reference to its data provider
    '                (e.g. %template.data_provider['dp0'].NAME_SHORT%)
    '   The evaluation of this ref is expensive. A helper may be generated for faster access.
    '
    '   Note: also presentation items may be linked to a DATA_PROVIDER but semantically
    '     in this case only the data provider properties (not the target query result/dimension)
    '     are used.
    '     In this case an empty query result counterpart is created in WebTemplate... (IDataProvider.Render?!)
    Public Shared Property DataProv(ByVal iItemNode As XmlElement) As IWebDataProvider
        Get
            ' DPNameNode adds a DATA_PROVIDER_REF param when none exists, so this branch sees
            ' Nothing only if that param cannot be found even after creation.
            Dim rNameNode As XmlElement = DPNameNode(iItemNode)
            Dim lDPName As String
            Dim lDPNode As XmlNode

            ' no associated data provider (e.g. Selection "Freitext", ...)
            If rNameNode Is Nothing Then
                Return Nothing
            Else
                lDPName = rNameNode.GetAttribute("value")
                ' association to a data provider exists, but is empty
                ' this way to address data provider is no longer possible
                If (lDPName = String.Empty) Then
                    ' An empty value is also what the setter writes for Nothing, so the
                    ' set-then-get round trip yields Nothing.
                    Return Nothing
                ElseIf (lDPName.IndexOf("'") > -1) Then
                    ' data provider name changed from $INSERT to N-version
                    Return Nothing
                End If
                ' The value is placed inside a quoted XPath literal. The apostrophe check
                ' above keeps it from ending that literal. The freshly created default %NV%
                ' gives //bi:data_provider[@name='%NV%'], which matches only a provider with
                ' exactly that name. Only the first match in the whole document is used.
                lDPNode = rNameNode.OwnerDocument.SelectSingleNode("//bi:data_provider[@name='" & lDPName & "']", BINamespaceManager.xmlnsmgr)

                ' Association to an non existing dataprovider (e.g. after deletion, ... )
                If lDPNode Is Nothing Then
                    Return Nothing
                End If

                ' Each read builds a new wrapper, so two reads never return the same object.
                Return New WebDataProvider(DirectCast(lDPNode, XmlElement))
            End If
        End Get
        Set(ByVal Value As IWebDataProvider)
            ' Nothing is stored as an empty value rather than removing the param.
            If (Value Is Nothing) Then
                WADsBIXDoc.CreateOverwriteParamAttribute(iItemNode, _
                                                         "DATA_PROVIDER_REF", _
                                                         "value", _
                                                         String.Empty)
            Else
                ' The getter matches this value against a provider's name attribute, so a
                ' provider can be found again only when its ID equals that name.
                WADsBIXDoc.CreateOverwriteParamAttribute(iItemNode, _
                                                         "DATA_PROVIDER_REF", _
                                                         "value", _
                                                         Value.ID)
            End If
        End Set
    End Property

    ' Section DBG_TEXT
    ' Purpose: compile a human readable string for debugging purposes
    Public Shared ReadOnly Property DebugText(ByVal iItemNode As XmlElement) As String
        Get
            Dim rDebugText As String
            ' Gives the name alone, or name(RendType) when a library item resolves, e.g.
            ' Table_1 with RendType X gives Table_1(X).
            rDebugText = Name(iItemNode)

            If (Not LibItem(iItemNode) Is Nothing) Then
                rDebugText = rDebugText & "(" & WebLibItem.RendType(iItemNode) & ")"
            End If

            Return rDebugText
        End Get
    End Property

    '=====================================================
    ' Section INTERNAL FUNCTIONS
    '=====================================================
    ' Purpose: Copy attribute collection from library web item
    ' Note: this is a very heavy and involving action and needs
    '       to merge the current collection with the library item
    '       collection. It needs to be skipped under most circumstances
    '       only to be used in very limited cases (w.g. clone a Web item)
    Private Sub CopyAttrCollFromLibItem(ByVal iItemNode As XmlElement)
        Log.Debug.Assert(LibItem(iItemNode) IsNot Nothing, "No information provided", "")
        'set the item tag attributes
        WADsBIXDoc.CopyAttribs(iItemNode, LibItem(iItemNode))
    End Sub

    ' one time operation in place of the automatic linkage
    Public Shared Sub CopyAttrCollFromLibItem(ByVal iItemNode As XmlElement, _
                                              ByVal iWebLibItem As XmlElement)
        ' Copies attributes from the given library element onto the item. The webitem link
        ' attribute is not set here.
        WADsBIXDoc.CopyAttribs(iItemNode, iWebLibItem)
    End Sub

    Private Shared Sub CopyBlobFromLibItem(ByVal iItemNode As XmlElement)
    End Sub

    '=====================================================
    ' Section HELPER FUNCTIONS
    '=====================================================
    Public Shared Function GetItemTypeName(ByVal iNode As XmlElement) As String
        If iNode Is Nothing Then
            ' A missing node yields an empty type name instead of an exception.
            Return String.Empty
        End If

        ' sealant check in case the type is not defined yet
        '   (this can only happen if the current item is an container)
        If iNode.GetAttribute("type") Is DBNull.Value Then
            Return String.Empty
        Else
            ' A missing type attribute also yields an empty string, since GetAttribute returns
            ' String.Empty for it.
            Return iNode.GetAttribute("type")
        End If
    End Function
End Class
