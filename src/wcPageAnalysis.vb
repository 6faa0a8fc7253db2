''' <summary>
''' What the analysis learns of one recovered page: its records' time range, its kind and the
''' contact it is guessed to belong to, and its place in a chain of pages of one conversation.
''' </summary>
Public Class wcPageAnalysis
    Public pg_nbr As Long
    Public table_name As String
    Public contact As String = "" ' "" until a contact is known; contactAnalysis3 passes it to Contains
    Public pg_type As Integer ' 0 one-to-one, 1 group
    Public record_count As Integer
    Public min_time As Long
    Public max_time As Long
    Public isCommercial As Boolean
    Public no_time_success_guess As Boolean
    Public possible_contacts As String = "" ' "name;" list
    Public exclusive_contacts As String = "" ' "name;" list
    Public nick_name_contact As String
    Public chain_next As Integer ' 0 not chained, -1 end of a chain, else the next page's index

    Public Function Clone() As wcPageAnalysis
        Return MemberwiseClone()
    End Function
End Class
