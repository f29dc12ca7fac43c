Namespace Cylaza.Mediware.CAS.Domain

    ''' <summary>One column of a print table layout.</summary>
    Public Class PrintField
        Public Property Id As String
        Public Property Title As String
        Public Property Visible As Boolean
        Public Property HeaderStyle As String
        Public Property ItemStyle As String
    End Class

    ''' <summary>A table layout defined in a print template under the placeholder "[Name]".</summary>
    Public Class PrintTable
        Public Property Name As String
        Public Property TableStyle As String
        Public Property HeaderRowStyle As String
        Public Property HeaderDefaultCellStyle As String
        Public Property ItemRowStyle As String
        Public Property ItemDefaultCellStyle As String
        Public Property Fields As New List(Of PrintField)
    End Class

    Public Class PrintTableList
        Inherits List(Of PrintTable)

        ''' <summary>The layout for a placeholder such as "[Item List]"; Nothing when the template has none.</summary>
        Public Function GetPrintTable(ByVal strKey As String) As PrintTable
            Return Find(Function(objTable) "[" & objTable.Name & "]" = strKey)
        End Function
    End Class

End Namespace
