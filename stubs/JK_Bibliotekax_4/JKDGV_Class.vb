' Stands in for the maker's library JK_Bibliotekax_4, which can't be had: shows an array of
' objects in a DataGridView, a row an object and a column a property.
Public Class JKDGV_Class
    Private WithEvents DGV As DataGridView

    Public Sub New(ByVal Siatka As DataGridView)
        DGV = Siatka
    End Sub

    ''' <summary>Shows Dane (an array, or Nothing for an empty grid). Nowe_Kolumny builds the columns
    ''' anew from the data; Zachowaj_Wiersz keeps the first row shown where the data still has it.</summary>
    Public Sub Odswiez_DGV(ByVal Nowe_Kolumny As Boolean, ByVal Dane As Object, ByVal Zachowaj_Wiersz As Boolean)
        Dim Pierwszy_Wiersz As Integer = DGV.FirstDisplayedScrollingRowIndex
        If Nowe_Kolumny Then DGV.Columns.Clear()
        DGV.AutoGenerateColumns = Nowe_Kolumny
        DGV.DataSource = Dane
        If Zachowaj_Wiersz AndAlso Pierwszy_Wiersz >= 0 AndAlso Pierwszy_Wiersz < DGV.RowCount Then
            DGV.FirstDisplayedScrollingRowIndex = Pierwszy_Wiersz
        End If
    End Sub

    ''' <summary>Shows every row again.</summary>
    Public Sub Usun_Filtry_DGV()
        For Each Wiersz As DataGridViewRow In DGV.Rows
            Wiersz.Visible = True
        Next
    End Sub

    ' A cell that holds an array (the positions of a document) reads as its elements' texts.
    Private Sub DGV_CellFormatting(ByVal sender As Object, ByVal e As DataGridViewCellFormattingEventArgs) Handles DGV.CellFormatting
        If TypeOf e.Value Is Array Then
            e.Value = String.Join("; ", CType(e.Value, Array).Cast(Of Object))
            e.FormattingApplied = True
        End If
    End Sub
End Class
