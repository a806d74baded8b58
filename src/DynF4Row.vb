' Holds five public string fields as one row, with no behaviour.
Option Strict On
Option Explicit On

Public Class DynF4Row

    Public WebItemName As String
    Public Parameter As String
    Public Value As String
    Public Text As String
    Public Index As String

End Class
