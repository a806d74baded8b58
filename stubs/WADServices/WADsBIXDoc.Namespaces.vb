' Stand-in for the namespace-forcing load of the maker's template services assembly
' (com.sap.bi.et.wad.WADServices.WADsBIXDoc).
Imports System.Xml
Imports System.Text.RegularExpressions
Imports com.sap.bi.et.common.BExXMLServices
Imports com.sap.bi.et.wad.wadconst

Namespace com.sap.bi.et.wad.WADServices

    Partial Public Class WADsBIXDoc

        ''' <summary>
        ''' Namespace declarations found in the sample win over the table's entries for the same
        ''' prefix.
        ''' </summary>
        Public Shared Sub SupersedeExtractedNamespaces(ByVal iNamespaces As Hashtable, ByVal iSample As String)
            If iSample Is Nothing Then Return
            For Each lMatch As Match In Regex.Matches(iSample, "xmlns:([\w.-]+)\s*=\s*(?:""([^""]*)""|'([^']*)')")
                iNamespaces(lMatch.Groups(1).Value) = lMatch.Groups(2).Value & lMatch.Groups(3).Value
            Next
        End Sub

        ''' <summary>
        ''' Loads the text; each prefix that it uses without declaring is declared on the root
        ''' element, with the table's namespace for it (the known namespaces when the table is
        ''' Nothing, the bisp namespace for an unknown prefix).
        ''' </summary>
        Public Shared Function LoadXMLForcingNamespaces(ByVal iText As String, ByVal iNamespaces As Hashtable) As BExXMLDoc
            Dim lNamespaces As New Hashtable
            For Each lPrefix As String In {"bi", "h", "BE"}
                lNamespaces(lPrefix) = BINamespaceManager.xmlnsmgr.LookupNamespace(lPrefix)
            Next
            If iNamespaces IsNot Nothing Then
                For Each lEntry As DictionaryEntry In iNamespaces
                    lNamespaces(lEntry.Key) = lEntry.Value
                Next
            End If
            SupersedeExtractedNamespaces(lNamespaces, iText)
            Dim lDoc As New BExXMLDoc
            Dim lText As String = iText
            For lDepth As Integer = 0 To 10
                Try
                    lDoc.LoadXml(lText)
                    Return lDoc
                Catch ex As XmlException
                    Dim lMatch As Match = Regex.Match(ex.Message, "'([^']+)' is an undeclared (?:namespace|prefix)")
                    If Not lMatch.Success OrElse lDepth = 10 Then Throw
                    Dim lPrefix As String = lMatch.Groups(1).Value
                    Dim lURI As String = If(CStr(lNamespaces(lPrefix)), BINamespaceManager.biuri)
                    ' The URI is escaped for the attribute and for the replacement pattern.
                    Dim lValue As String = lURI.Replace("&", "&amp;").Replace("""", "&quot;").Replace("$", "$$")
                    Dim lNew As String = Regex.Replace(lText, "^(\s*(?:<\?[^>]+\?>\s*)?<[^?!][^\s/>]*)", "$1 xmlns:" & lPrefix & "=""" & lValue & """")
                    If lNew = lText Then Throw
                    lText = lNew
                End Try
            Next
            Return lDoc
        End Function

    End Class

End Namespace
