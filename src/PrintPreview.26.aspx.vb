Partial Class EMR_PrintPreview
    Inherits System.Web.UI.Page

    ''' <summary>Registers a start-up script on this page.</summary>
    Private Sub RunScript(ByVal Script As String, ByVal AddScriptTags As Boolean)
        Dim objGen As New GenFunction
        objGen.RunScript(Me, Script, AddScriptTags)
    End Sub

    ''' <summary>The visit's eye examination, as HTML, for the eye examination summary.</summary>
    Private Function EyeExamSummary(ByVal PtNo As String, ByVal DoCode As String, ByVal VisitNo As String, ByVal Type As String) As String
        Throw New NotImplementedException()
    End Function

    ''' <summary>The visit's eye examination, as HTML, for the eye examination summary (second layout).</summary>
    Private Function EyeExaminSummary(ByVal PtNo As String, ByVal DoCode As String, ByVal VisitNo As String) As String
        Throw New NotImplementedException()
    End Function

End Class
