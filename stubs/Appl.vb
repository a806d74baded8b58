' Stand-in for the logging and message-box services of the maker's common assembly
' (com.sap.bi.et.common.appl). Log records and writes to the trace, never throws and never
' stops the caller; Message.MsgBox writes the message to the log, keeps the last one and shows
' nothing.
Imports System.Collections.Generic

Namespace com.sap.bi.et.common.appl

    Public Class Log
        Public Enum Level
            SUPER = 0
            Debug1 = 1
            Info = 2
            WARNING = 3
            [Error] = 4
        End Enum

        Private Shared ReadOnly mLock As New Object
        Private Shared ReadOnly mEntries As New List(Of String)

        ''' <summary>The trace level in force; SUPER asks for the most checks.</summary>
        Public Shared TraceLevel As Level = Level.Info

        ''' <summary>Every recorded line, oldest first.</summary>
        Public Shared ReadOnly Property Entries() As String()
            Get
                SyncLock mLock
                    Return mEntries.ToArray()
                End SyncLock
            End Get
        End Property

        Public Shared Sub Push(ByVal iText As String)
            Push(Level.Info, iText, Nothing)
        End Sub

        Public Shared Sub Push(ByVal iLevel As Level, ByVal iText As String, ByVal iDetail As Object)
            Dim lLine As String = iLevel.ToString() & ": " & iText
            If iDetail IsNot Nothing Then lLine &= " " & iDetail.ToString()
            SyncLock mLock
                mEntries.Add(lLine)
                If mEntries.Count > 10000 Then mEntries.RemoveRange(0, 5000)
            End SyncLock
            Try
                System.Diagnostics.Trace.WriteLine(lLine)
            Catch
            End Try
        End Sub

        ''' <summary>Checks that record failures and go on.</summary>
        Public Class Checker
            Private ReadOnly mName As String
            Friend Sub New(ByVal iName As String)
                mName = iName
            End Sub
            Public Sub Assert(ByVal iCondition As Boolean, ByVal iMessage As String, Optional ByVal iDetail As String = Nothing)
                If Not iCondition Then Push(Level.WARNING, mName & " assertion failed: " & iMessage, iDetail)
            End Sub
            Public Sub Fail(ByVal iMessage As String, Optional ByVal iDetail As String = Nothing)
                Push(Level.WARNING, mName & " failure: " & iMessage, iDetail)
            End Sub
            Public Sub Exception(ByVal iMessage As String, ByVal iEx As System.Exception)
                Push(Level.Error, mName & " exception: " & iMessage, If(iEx Is Nothing, Nothing, iEx.ToString()))
            End Sub
            Public Sub Exception(ByVal iEx As System.Exception, Optional ByVal iMessage As String = Nothing)
                Exception(If(iMessage, ""), iEx)
            End Sub
        End Class

        Public Shared ReadOnly Debug As New Checker("Debug")
        Public Shared ReadOnly Trace As New Checker("Trace")
    End Class

    Public Class Message
        Private Shared mLast As String

        ''' <summary>The text of the last message box.</summary>
        Public Shared ReadOnly Property LastMessage() As String
            Get
                Return mLast
            End Get
        End Property

        Public Shared Function MsgBox(ByVal iPrompt As String, Optional ByVal iButtons As MsgBoxStyle = MsgBoxStyle.OkOnly, Optional ByVal iTitle As Object = Nothing) As MsgBoxResult
            mLast = iPrompt
            Log.Push(Log.Level.WARNING, "MsgBox: " & iPrompt, iTitle)
            Return MsgBoxResult.Ok
        End Function
    End Class

End Namespace
