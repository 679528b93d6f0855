Imports System.Configuration
Imports Npgsql

Namespace Cylaza.Sysatro.CAS.Domain
    ''' <summary>Runs the BLL classes' queries on the hospital database (connection string "EMR" in web.config).
    ''' Values always go in as parameters @p0, @p1 ... in the order given; an empty date as NULL.</summary>
    Friend Module DataAccess
        Private Function Connect() As NpgsqlConnection
            Dim con As New NpgsqlConnection(ConfigurationManager.ConnectionStrings("EMR").ConnectionString)
            con.Open()
            Return con
        End Function

        Private Function Command(ByVal con As NpgsqlConnection, ByVal sql As String, ByVal args() As Object) As NpgsqlCommand
            Dim cmd As New NpgsqlCommand(sql, con)
            For i As Integer = 0 To args.Length - 1
                Dim value As Object = args(i)
                ' An empty date (Date.MinValue, what Nothing gives a Date) goes in as NULL.
                If TypeOf value Is Date AndAlso CDate(value) = Date.MinValue Then value = Nothing
                If value Is Nothing OrElse IsDBNull(value) OrElse TypeOf value Is Byte() Then
                    cmd.Parameters.AddWithValue("p" & i, If(value, DBNull.Value))
                Else
                    ' Sent as text of unknown type: the server reads it as the type of the column it meets.
                    If TypeOf value Is Date Then value = CDate(value).ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
                    cmd.Parameters.Add(New NpgsqlParameter("p" & i, NpgsqlTypes.NpgsqlDbType.Unknown) With {.Value = Convert.ToString(value, Globalization.CultureInfo.InvariantCulture)})
                End If
            Next
            Return cmd
        End Function

        Friend Function GetTable(ByVal sql As String, ByVal ParamArray args() As Object) As DataTable
            Dim dt As New DataTable()
            Using con As NpgsqlConnection = Connect(), da As New NpgsqlDataAdapter(Command(con, sql, args))
                da.Fill(dt)
            End Using
            Return dt
        End Function

        Friend Function Execute(ByVal sql As String, ByVal ParamArray args() As Object) As Integer
            Using con As NpgsqlConnection = Connect(), cmd As NpgsqlCommand = Command(con, sql, args)
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

        ''' <summary>One Dto per row: each property takes the column of its name (any case), when there is one.</summary>
        Friend Function ToList(Of T As New)(ByVal dt As DataTable) As List(Of T)
            Dim list As New List(Of T)
            For Each row As DataRow In dt.Rows
                Dim dto As T = NewDto(Of T)()
                For Each prop As Reflection.PropertyInfo In GetType(T).GetProperties()
                    If Not prop.CanWrite OrElse Not dt.Columns.Contains(prop.Name) OrElse IsDBNull(row(prop.Name)) Then Continue For
                    Dim target As Type = If(Nullable.GetUnderlyingType(prop.PropertyType), prop.PropertyType)
                    prop.SetValue(dto, If(target.IsEnum, [Enum].ToObject(target, row(prop.Name)), Convert.ChangeType(row(prop.Name), target)), Nothing)
                Next
                list.Add(dto)
            Next
            Return list
        End Function

        ''' <summary>The Dto of the first row, or an empty Dto when there is none.</summary>
        Friend Function ToDto(Of T As New)(ByVal dt As DataTable) As T
            Return If(dt.Rows.Count > 0, ToList(Of T)(dt)(0), NewDto(Of T)())
        End Function

        ''' <summary>A new Dto whose text properties hold "" rather than Nothing.</summary>
        Private Function NewDto(Of T As New)() As T
            Dim dto As New T()
            For Each prop As Reflection.PropertyInfo In GetType(T).GetProperties()
                If prop.CanWrite AndAlso prop.PropertyType Is GetType(String) AndAlso prop.GetIndexParameters().Length = 0 Then prop.SetValue(dto, "", Nothing)
            Next
            Return dto
        End Function
    End Module
End Namespace
