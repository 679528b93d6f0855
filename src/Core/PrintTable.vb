Namespace Cylaza.Sysatro.CAS.Core
    ''' <summary>One column of a print table laid out in a template.</summary>
    Public Class PrintField
        Public Property Id As String
        Public Property Title As String
        Public Property Visible As Boolean = True
        Public Property HeaderStyle As String = ""
        Public Property ItemStyle As String = ""
    End Class

    ''' <summary>A table laid out in a template: its styles and its columns.</summary>
    Public Class PrintTable
        Public Property Name As String
        Public Property TableStyle As String = ""
        Public Property HeaderRowStyle As String = ""
        Public Property HeaderDefaultCellStyle As String = ""
        Public Property ItemRowStyle As String = ""
        Public Property ItemDefaultCellStyle As String = ""
        Public Property Fields As New List(Of PrintField)
    End Class

    ''' <summary>The print tables of a template.</summary>
    Public Class PrintTableList
        Public Property PrintTables As New List(Of PrintTable)

        ''' <summary>The table of this name (any case), or Nothing.</summary>
        Public Function GetPrintTable(ByVal Name As String) As PrintTable
            Return PrintTables.FirstOrDefault(Function(t) String.Equals(t.Name, Name, StringComparison.OrdinalIgnoreCase))
        End Function
    End Class
End Namespace
