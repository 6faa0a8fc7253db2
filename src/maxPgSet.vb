Option Explicit On
Option Strict On

''' <summary>
''' Groups page numbers with a time range and a user list string.
''' </summary>
Public Class maxPgSet
    Public pgSet As New Collection
    Public min_time As Long
    Public max_time As Long
    Public common_user_list As String

    ''' <summary>
    ''' Appends to a VB Collection, whose items are indexed from 1.
    ''' </summary>
    Public Function addPg(ByVal pg_nbr As Integer) As Object
        pgSet.Add(pg_nbr)
    End Function

End Class
