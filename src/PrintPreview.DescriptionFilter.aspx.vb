' Adds a shared helper to the print preview page that turns a description into a filter expression
' matching on the DESCRIPTION column.
Imports System.Data.SqlClient
Imports Microsoft.VisualBasic
Imports Sysatro.Portal.DataLayer
Imports CRYSTAL_FILE_PATH
Imports System.Web.Configuration
Imports System.Web.Services
Imports System.Web.Script.Services
Imports CylazaFx40.Sysatro.CAS.Core
Imports CylazaFx40.Sysatro.CAS.Domain
Imports CylazaFx40.Sysatro.CAS.Domain.Enums
Imports System.Security.AccessControl
Imports Cylaza.Sysatro.PdfGenerator.Shared
Imports Cylaza.Sysatro.PdfGenerator.ConversionEngine


Partial Class EMR_PrintPreview
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

    ''' <summary>
    ''' The desc argument must not be Nothing, because Replace is called on it directly.
    ''' </summary>
    Private Shared Function BuildDescriptionFilter(ByVal desc As String) As String
        ' Doubling each single quote keeps the value inside the quoted literal, so O'Neil becomes
        ' DESCRIPTION = 'O''Neil'.
        Dim filter As String = "DESCRIPTION = '" & desc.Replace("'", "''") & "'"
        Return filter
    End Function

End Class
