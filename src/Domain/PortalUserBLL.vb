Namespace Cylaza.Sysatro.CAS.Domain
    Public Class PortalUserBLL
        ''' <summary>The mobile app's settings: MSC_HOSTIPADDRESS (this site's address the app links to), MSC_CHATBOTSENDURL (the WhatsApp gateway).</summary>
        Public Function GetMobAppSettings(ByVal appName As String) As DataTable
            Return GetTable("SELECT * FROM mobappsettings WHERE msc_appname = @p0", appName)
        End Function

        ''' <summary>The hospital's portal settings with the user the portal signs in as (PSC_DEFPORTALUSCODE, USC_NAME).</summary>
        Public Function GetPortalSettings(ByVal hoCode As String) As DataTable
            Return GetTable("SELECT p.*, u.usc_name FROM portalsettings p JOIN users u ON u.usc_code = p.psc_defportaluscode WHERE p.mh_code = @p0", hoCode)
        End Function
    End Class
End Namespace
