Imports System.Net.Http

Public Class Form1
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Friend Shared Function GetNothing() As Object
        Return Nothing
    End Function

    Friend Shared Sub FillSquares()
        ' Bound 999 gives 1000 slots, 0 to 999; largest square, 998001, fits Integer.
        Dim squares(999) As Integer
        For index As Integer = 0 To 999
            squares(index) = index * index
        Next
    End Sub
End Class
