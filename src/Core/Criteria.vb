Imports System.Text.RegularExpressions

Namespace Cylaza.Sysatro.CAS.Core
    ''' <summary>Filter conditions for the Retrieve methods: field, operator, value and the conjunction to the next one.</summary>
    Public Class Criteria
        Private ReadOnly Items As New List(Of String())
        Private ReadOnly Values As New List(Of Object)
        Private Shared ReadOnly Operators As String() = {"=", "<>", "<", ">", "<=", ">=", "LIKE"}

        Public Sub Add(ByVal Field As String, ByVal Operation As String, ByVal Value As Object, Optional ByVal Conjunction As String = "")
            If Not Regex.IsMatch(Field, "^\w+$") OrElse Array.IndexOf(Operators, Operation.ToUpper()) < 0 Then
                Throw New ArgumentException("Invalid criteria: " & Field & " " & Operation)
            End If
            Items.Add({Field, Operation.ToUpper(), If(Conjunction.Trim().ToUpper() = "OR", "OR", "AND")})
            Values.Add(Value)
        End Sub

        Public Sub Clear()
            Items.Clear()
            Values.Clear()
        End Sub

        ''' <summary>The WHERE condition over the given field-to-column names (a field not named there is refused),
        ''' its values appended to Args as parameters @pN.</summary>
        Friend Function ToWhere(ByVal Columns As Dictionary(Of String, String), ByVal Args As List(Of Object)) As String
            Dim sql As String = ""
            For i As Integer = 0 To Items.Count - 1
                Dim column As String = Nothing
                If Not Columns.TryGetValue(Items(i)(0).ToUpper(), column) Then Throw New ArgumentException("Unknown criteria field: " & Items(i)(0))
                If i > 0 Then sql &= " " & Items(i - 1)(2) & " "
                sql &= column & " " & Items(i)(1) & " @p" & Args.Count
                Args.Add(Values(i))
            Next
            Return If(sql = "", "TRUE", sql)
        End Function
    End Class
End Namespace
