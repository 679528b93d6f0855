Namespace Cylaza.Sysatro.CAS.Domain
    ''' <summary>Lab and radiology results. A sample is BMC_SLNO; BMC_CNT its line (an empty BMC_CNT takes every line).</summary>
    Public Class LabResultBLL
        ''' <summary>The cytology results of these lines and tests (quoted SQL lists the page builds), each written
        ''' into the template's [TestName] and [LabresultData].</summary>
        Public Function DrawCytologyTest(ByVal bmcSlNo As String, ByVal bmcCntList As String, ByVal pdCodeSubList As String, ByVal template As String) As String
            Dim html As String = ""
            For Each row As DataRow In GetTable("SELECT * FROM labcytology WHERE bmc_slno = @p0 AND bmc_cnt::text IN (" & bmcCntList & ") AND pd_code IN (" & pdCodeSubList & ") ORDER BY bmc_cnt, pd_code", bmcSlNo).Rows
                html &= template.Replace("[TestName]", row("TESTNAME").ToString()).Replace("[LabresultData]", row("RESULTDATA").ToString())
            Next
            Return html
        End Function

        ''' <summary>The addenda written to a test after its result, in order (Aec_Data).</summary>
        Public Function GetAddendumResultEntry(ByVal bmcSlNo As String, ByVal bmcCnt As String, ByVal pdCode As String, ByVal pdCodeSub As String, ByVal source As String) As DataTable
            Return GetTable("SELECT * FROM labaddendum WHERE bmc_slno = @p0 AND bmc_cnt::text = @p1 AND pd_code = @p2 AND tsc_pdcodesub = @p3 ORDER BY aen_line", bmcSlNo, bmcCnt, pdCode, pdCodeSub)
        End Function

        Public Function GetDifferentialCountResult(ByVal bmcSlNo As String, ByVal bmcCnt As String) As DataTable
            Return GetTable("SELECT * FROM labdifferentialcount WHERE bmc_slno = @p0 AND (@p1 = '' OR bmc_cnt::text = @p1) ORDER BY bmc_cnt", bmcSlNo, bmcCnt)
        End Function

        ''' <summary>The formatted (word-processor) results of a test.</summary>
        Public Function GetFormatedFormResult(ByVal bmcSlNo As String, ByVal bmcCnt As String, ByVal pdCode As String, ByVal pdCodeSub As String) As DataTable
            Return GetTable("SELECT * FROM labformattedresult WHERE bmc_slno = @p0 AND bmc_cnt::text = @p1 AND pd_code = @p2 AND tsc_pdcodesub = @p3", bmcSlNo, bmcCnt, pdCode, pdCodeSub)
        End Function

        Public Function GetFreeFormResult(ByVal bmcSlNo As String, Optional ByVal bmcCnt As String = "") As DataTable
            Return GetTable("SELECT * FROM labfreeform WHERE bmc_slno = @p0 AND (@p1 = '' OR bmc_cnt::text = @p1) ORDER BY bmc_cnt", bmcSlNo, bmcCnt)
        End Function

        Public Function GetGlucoseToleranceTest(ByVal bmcSlNo As String, ByVal bmcCnt As String) As DataTable
            Return GetTable("SELECT * FROM labglucosetolerance WHERE bmc_slno = @p0 AND (@p1 = '' OR bmc_cnt::text = @p1) ORDER BY bmc_cnt, gtn_line", bmcSlNo, bmcCnt)
        End Function

        ''' <summary>The histopathology reports of a sample (TSC_MAIN_PDCODESUB names the test each belongs to).</summary>
        Public Function GetHistopathology(ByVal bmcSlNo As String, ByVal bmcCnt As String) As DataTable
            Return GetTable("SELECT * FROM labhistopathology WHERE bmc_slno = @p0 AND (@p1 = '' OR bmc_cnt::text = @p1) ORDER BY bmc_cnt, tsc_pdcodesub", bmcSlNo, bmcCnt)
        End Function

        ''' <summary>The footer note (interepretation) of a test.</summary>
        Public Function GetInterPretation(ByVal bmcSlNo As String, ByVal bmcCnt As String, ByVal pdCode As String, ByVal pdCodeSub As String, ByVal option1 As String, ByVal option2 As String, ByVal option3 As String) As DataTable
            Return GetTable("SELECT * FROM labinterpretation WHERE bmc_slno = @p0 AND bmc_cnt::text = @p1 AND pd_code = @p2", bmcSlNo, bmcCnt, pdCode)
        End Function

        ''' <summary>The patient's lab tests collected from fromDate to toDate, both days included.</summary>
        Public Function GetLabResults(ByVal ptNo As String, ByVal fromDate As Date, ByVal toDate As Date, ByVal option1 As String, ByVal option2 As String, ByVal option3 As String, ByVal option4 As String, ByVal doCode As String, ByVal option5 As String, ByVal option6 As Integer, ByVal option7 As String, ByVal option8 As Integer, ByVal option9 As String) As DataTable
            Return GetTable("SELECT * FROM labresult WHERE pt_no = @p0 AND bmd_coll >= @p1::date AND bmd_coll < @p2::date + 1", ptNo, fromDate, toDate)
        End Function

        ''' <summary>One row per antibiotic of a culture; the sample's own fields repeat on each.</summary>
        Public Function GetMicrobiology(ByVal bmcSlNo As String, ByVal bmcCnt As String, ByVal option1 As String, ByVal option2 As String) As DataTable
            Return GetTable("SELECT * FROM labmicrobiology WHERE bmc_slno = @p0 AND (@p1 = '' OR bmc_cnt::text = @p1) ORDER BY bmc_cnt, mrn_line", bmcSlNo, bmcCnt)
        End Function

        ''' <summary>The normal ranges of a sample's tests (BMC_CNT, TSC_PDCODESUB name the test).</summary>
        Public Function GetNormalValue(ByVal bmcSlNo As String, ByVal bmcCnt As String) As DataTable
            Return GetTable("SELECT * FROM labnormalvalue WHERE bmc_slno = @p0 AND (@p1 = '' OR bmc_cnt::text = @p1) ORDER BY bmc_cnt, tsc_pdcodesub, nvn_line", bmcSlNo, bmcCnt)
        End Function

        ''' <summary>The patient's radiology results: by bill (and serial, when given), else those scanned from
        ''' fromDate to toDate (of one procedure, when pdCode is given); the latest first.</summary>
        Public Function GetScanResult(ByVal ptNo As String, ByVal fromDate As Date, ByVal toDate As Date, ByVal billNo As String, ByVal serial As String, ByVal pdCode As String, ByVal doCode As String, ByVal option1 As String, ByVal option2 As Integer, ByVal option3 As String, ByVal option4 As Integer) As DataTable
            Return GetTable("SELECT * FROM scanresult WHERE pt_no = @p0 AND CASE WHEN @p3 <> '' THEN bill_no = @p3 AND (@p4 = '' OR serial = @p4) " &
                            "ELSE scan_date >= @p1::date AND scan_date < @p2::date + 1 AND (@p5 = '' OR pd_code = @p5) END ORDER BY scan_date DESC, serial",
                            ptNo, fromDate, toDate, If(billNo, ""), If(serial, ""), If(pdCode, ""))
        End Function

        Public Function GetSemenAnalysis(ByVal bmcSlNo As String, ByVal bmcCnt As String) As DataTable
            Return GetTable("SELECT * FROM labsemen WHERE bmc_slno = @p0 AND (@p1 = '' OR bmc_cnt::text = @p1) ORDER BY bmc_cnt", bmcSlNo, bmcCnt)
        End Function

        Public Function GetStoolTestResult(ByVal bmcSlNo As String, ByVal bmcCnt As String) As DataTable
            Return GetTable("SELECT * FROM labstool WHERE bmc_slno = @p0 AND (@p1 = '' OR bmc_cnt::text = @p1) ORDER BY bmc_cnt", bmcSlNo, bmcCnt)
        End Function

        Public Function GetUrineMicroResult(ByVal bmcSlNo As String, ByVal bmcCnt As String) As DataTable
            Return GetTable("SELECT * FROM laburinemicro WHERE bmc_slno = @p0 AND (@p1 = '' OR bmc_cnt::text = @p1) ORDER BY bmc_cnt", bmcSlNo, bmcCnt)
        End Function
    End Class
End Namespace
