Imports com.sap.bi.et
Imports System.Xml

Imports com.sap.bi.et.wad.WADServices
Imports com.sap.bi.et.wad.WADSnapShots
Imports com.sap.bi.et.wad.WADConst
Imports com.sap.bi.et.common.BExXMLServices
Imports com.sap.bi.et.common.BExCommon.BExCommonConst
Imports com.sap.bi.et.common.BExCommon.XML_Token
Imports com.sap.bi.et.common.appl

''' <summary>
''' Creates unique default item names within a template. DefInstance hands out one shared
''' instance, but the implicit public constructor still allows more.
''' </summary>
Public Class WebItemTagFactory
    Implements com.sap.bi.et.wad.WADConst.IWebItemTagFactory

    '=====================================================
    ' Section VARIABLES
    '=====================================================
    Private Shared sDefault As WebItemTagFactory

    '=====================================================
    ' Section CLASS FUNCTIONS
    '=====================================================
    ' like a singleton
    ' this limit the amount of factory instances to one
    ' note that this is only partially true for .NET-Factories
    Public Shared ReadOnly Property DefInstance() As WebItemTagFactory
        Get
            ' Created on first access and then reused for every later call.
            If (sDefault Is Nothing) Then
                sDefault = New WebItemTagFactory
            End If

            Return sDefault
        End Get
    End Property

    '=====================================================
    ' Section CREATION FUNCTIONS
    '=====================================================
    ' Purpose: generate automatic content for the ItemName
    '   take the "text" if nothing better is known
    Private Function DefaultName(ByVal iTemplate As IWebTemplate, _
                                 ByVal iItem As IWebRenderer) As String
        Dim lPlausible As Boolean
        Dim lID As Integer

        lPlausible = True
        ' Tries Text_1, Text_2 and so on until no item tag in the template has that name. lID
        ' starts at 0, so the first candidate is _1. With Chart_1 and Chart_2 already present,
        ' Text Chart gives Chart_3. Each try scans every item tag.
        While lPlausible
            lID = lID + 1
            DefaultName = iItem.Text & "_" & CStr(lID)
            lPlausible = False
            Dim rItemTag As XmlElement
            For Each rItemTag In iTemplate.ItemTags
                If (WebItemTag.Name(rItemTag) = DefaultName) Then
                    lPlausible = True
                End If
            Next
        End While
    End Function
    ' compile a default name, taken from iItem.Text and running index
    '   no tight binding to a specific template is done
    ' Purpose: generate automatic content for the ItemName
    '   take the "text" if nothing better is known
    Private Function DefaultName(ByVal iTemplate As IWebTemplate, _
                                 ByVal iItem As XmlElement) As String
        Dim lPlausible As Boolean
        Dim lID As Integer

        lPlausible = True
        While lPlausible
            lID = lID + 1
            ' Same search as above, but the text comes from the library element instead of a
            ' renderer.
            DefaultName = WebLibItem.Text(iItem) & "_" & CStr(lID)
            lPlausible = False
            Dim rItemTag As XmlElement
            For Each rItemTag In iTemplate.ItemTags
                If (WebItemTag.Name(rItemTag) = DefaultName) Then
                    lPlausible = True
                End If
            Next
        End While
    End Function
End Class
