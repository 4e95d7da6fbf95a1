' Stands in for the maker's library JK_Bibliotekax_4, which can't be had: the identifier of a
' form's status.
Public Module Module_Form_Status
    ''' <summary>A new, unique identifier of the form's status.</summary>
    Public Function Generuj_New_STAT_Identyfikator() As String
        Return Guid.NewGuid.ToString
    End Function
End Module
