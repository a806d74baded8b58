' Stand-in for the file, trace, GUID, escaping, registry and HTML DOM services of the maker's
' common assembly (com.sap.bi.et.common). Settings and the registry are plain in-memory values
' that the host may set; files are resolved against the output folder.
Imports System.IO
Imports System.Text
Imports System.Collections.Generic

Namespace com.sap.bi.et.common

    Public Class BExFileServices
        Public Const cDirSep As String = "\"

        ''' <summary>
        ''' Backslashes become this system's separator; a relative name is taken under the output
        ''' folder.
        ''' </summary>
        Public Shared Function ResolveFilename(ByVal iName As String) As String
            Dim lName As String = iName.Replace("\"c, Path.DirectorySeparatorChar)
            If Not Path.IsPathRooted(lName) Then lName = Path.Combine(AppContext.BaseDirectory, lName)
            Return lName
        End Function

        Public Shared Sub StringToFile(ByVal iName As String, ByVal iText As String)
            StringToFileFN(ResolveFilename(iName), iText)
        End Sub

        Public Shared Sub StringToFileFN(ByVal iFullName As String, ByVal iText As String)
            Dim lDir As String = Path.GetDirectoryName(iFullName)
            If lDir <> String.Empty Then Directory.CreateDirectory(lDir)
            File.WriteAllText(iFullName, If(iText, ""), New UTF8Encoding(False))
        End Sub

        Public Shared Function FileToString(ByVal iName As String) As String
            Return File.ReadAllText(ResolveFilename(iName))
        End Function

        Public Shared Function GetEntryAssemblyFileVersion() As String
            Dim lAsm As Reflection.Assembly = If(Reflection.Assembly.GetEntryAssembly(), GetType(BExFileServices).Assembly)
            Return lAsm.GetName().Version.ToString()
        End Function
    End Class

    Public Class BExGUID
        ''' <summary>A new unique key of 25 characters (a GUID in base 36).</summary>
        Public Shared Function GetGuid25() As String
            Dim lValue As New Numerics.BigInteger(Guid.NewGuid().ToByteArray().Concat(New Byte() {0}).ToArray())
            Const cDigits As String = "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ"
            Dim lOut As New StringBuilder
            For i As Integer = 1 To 25
                lOut.Insert(0, cDigits(CInt(lValue Mod 36)))
                lValue /= 36
            Next
            Return lOut.ToString()
        End Function
    End Class

    Public Class BExTrace
        ''' <summary>The application prefix of the trace.</summary>
        Public Shared APPPrefix As String = ""

        Public Class TrcApp
            Public Shared TraceVerbose As Boolean = False
        End Class

        Public Shared Sub Write(ByVal iText As String)
            appl.Log.Push(appl.Log.Level.Debug1, iText, Nothing)
        End Sub

        Public Shared Sub WriteLineADMIN(ByVal iText As String, ByVal iDetail As String)
            appl.Log.Push(appl.Log.Level.Info, iText, iDetail)
        End Sub

        ''' <summary>Writes the text with line numbers.</summary>
        Public Shared Sub WriteLineNumber(ByVal iText As String, ByVal iLevel As TraceLevel)
            Dim lLines() As String = If(iText, "").Split(ChrW(10))
            For i As Integer = 0 To lLines.Length - 1
                Write((i + 1).ToString() & ": " & lLines(i))
            Next
        End Sub

        ''' <summary>A new folder name under the output folder's trace folder; writing a file there makes it.</summary>
        Public Shared Function GetUniqueTraceDir(ByVal iName As String) As String
            Return Path.Combine(AppContext.BaseDirectory, "trace", iName & "_" & BExGUID.GetGuid25())
        End Function
    End Class

    ''' <summary>
    ''' UTF-7 (RFC 2152) with letters, digits and a few marks as the only direct characters, so the
    ''' result may stand in an attribute or HTML text as it is.
    ''' </summary>
    Public Class EscapingServices
        Private Const cB64 As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789+/"

        Private Shared Function IsDirect(ByVal c As Char) As Boolean
            Return (c >= "A"c AndAlso c <= "Z"c) OrElse (c >= "a"c AndAlso c <= "z"c) OrElse
                   (c >= "0"c AndAlso c <= "9"c) OrElse " (),.:?_".IndexOf(c) >= 0
        End Function

        Public Shared Function EncStringUTF7(ByVal iText As String) As String
            Dim lOut As New StringBuilder
            Dim i As Integer = 0
            Do While i < iText.Length
                Dim c As Char = iText(i)
                If IsDirect(c) Then
                    lOut.Append(c)
                    i += 1
                ElseIf c = "+"c Then
                    lOut.Append("+-")
                    i += 1
                Else
                    Dim lBits As Integer = 0, lBuffer As Integer = 0
                    lOut.Append("+"c)
                    Do While i < iText.Length AndAlso Not IsDirect(iText(i)) AndAlso iText(i) <> "+"c
                        lBuffer = (lBuffer << 16) Or AscW(iText(i))
                        lBits += 16
                        Do While lBits >= 6
                            lBits -= 6
                            lOut.Append(cB64((lBuffer >> lBits) And 63))
                        Loop
                        lBuffer = lBuffer And ((1 << lBits) - 1)
                        i += 1
                    Loop
                    If lBits > 0 Then lOut.Append(cB64((lBuffer << (6 - lBits)) And 63))
                    lOut.Append("-"c)
                End If
            Loop
            Return lOut.ToString()
        End Function

        ''' <summary>The bytes, each taken as one character, encoded as text.</summary>
        Public Shared Function EncStringUTF7(ByVal iBytes As Byte()) As String
            Return EncStringUTF7(Encoding.Latin1.GetString(iBytes))
        End Function

        Public Shared Function DecStringUTF7(ByVal iText As String) As String
            Dim lOut As New StringBuilder
            Dim i As Integer = 0
            Do While i < iText.Length
                Dim c As Char = iText(i)
                i += 1
                If c <> "+"c Then
                    lOut.Append(c)
                ElseIf i < iText.Length AndAlso iText(i) = "-"c Then
                    lOut.Append("+"c)
                    i += 1
                Else
                    Dim lBits As Integer = 0, lBuffer As Integer = 0
                    Do While i < iText.Length AndAlso cB64.IndexOf(iText(i)) >= 0
                        lBuffer = (lBuffer << 6) Or cB64.IndexOf(iText(i))
                        lBits += 6
                        If lBits >= 16 Then
                            lBits -= 16
                            lOut.Append(ChrW((lBuffer >> lBits) And &HFFFF))
                            lBuffer = lBuffer And ((1 << lBits) - 1)
                        End If
                        i += 1
                    Loop
                    If i < iText.Length AndAlso iText(i) = "-"c Then i += 1
                End If
            Loop
            Return lOut.ToString()
        End Function
    End Class

    ''' <summary>
    ''' Stand-in for the Windows registry: an in-memory table keyed "section\name" that the host may
    ''' fill.
    ''' </summary>
    Public Class BExRegistryServices
        Public Shared ReadOnly HKLMValues As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        Public Shared Function RegistryGetHKLMValue(ByVal iSection As String, ByVal iName As String, ByVal iDefault As String) As String
            Dim lValue As String = Nothing
            If HKLMValues.TryGetValue(iSection & "\" & iName, lValue) Then Return lValue
            Return iDefault
        End Function
    End Class

    Public Class HTMLDOMServices
        ''' <summary>Sets the attribute when there is an element to set it on.</summary>
        Public Shared Sub SetAttributeSafeString(ByVal iElement As Object, ByVal iName As String, ByVal iValue As String)
            If iElement IsNot Nothing Then CType(iElement, mshtml.IHTMLElement).setAttribute(iName, iValue, 1)
        End Sub

        Public Shared Function HTMLAttributeEncode(ByVal iText As String) As String
            Return iText.Replace("&", "&amp;").Replace("<", "&lt;").Replace("""", "&quot;").Replace("'", "&#39;")
        End Function
    End Class

End Namespace
