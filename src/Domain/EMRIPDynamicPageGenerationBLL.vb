Namespace Cylaza.Sysatro.CAS.Domain
    Public Class EMRIPDynamicPageGenerationBLL
        Public Function LoadHTMLForDynamicPagePrint(ByVal pageDto As EMRIPDynamicPageGenerationDto, ByVal savedData As DataTable, ByVal loadData As Boolean, ByVal callFrom As String) As String
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace
