' Counts how many times each string tag is added, for the run and provider summaries. Tags,
' SumTags and ToString all walk the same sorted key list, so output order is stable.
Imports System.Collections.Generic

Public Class Bag
    ' Poor mans fascade for dictionary.
    Private b As Dictionary(Of String, Integer)

    Public Sub New()
        b = New Dictionary(Of String, Integer)()
    End Sub

    Public Sub Add(tag As String)
        If b.ContainsKey(tag) Then
            b(tag) = b(tag) + 1
        Else
            b(tag) = 1
        End If
    End Sub

    Public Function Count(tag As String) As Integer
        If b.ContainsKey(tag) Then Return b(tag) Else Return 0
    End Function

    Public Function Tags() As List(Of String)
        Dim l As New List(Of String)(b.Keys)
        l.Sort()
        Return l
    End Function

    ''' <summary>
    ''' Example: adding "100" twice and "x" once gives Count("100") = 2 and SumTags = 3; an empty
    ''' bag sums to 0.
    ''' </summary>
    Public Function SumTags() As Integer
        Dim s As Integer
        For Each k As String In Tags()
            s += Count(k)
        Next
        Return s
    End Function

    Public Overrides Function ToString() As String
        Dim s As String = ""

        For Each k As String In Tags()
            s &= k & ": " & Count(k).ToString() & vbCrLf
        Next

        s &= "----------------" & vbCrLf
        s &= "Total: " & Me.SumTags().ToString & vbCrLf

        Return s
    End Function

End Class
