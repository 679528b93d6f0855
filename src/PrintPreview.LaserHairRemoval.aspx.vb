Imports System
Imports System.IO
Imports System.Text
Imports System.Data
Imports System.Data.SqlClient
Imports System.Transactions
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports CylazaFx40.Sysatro.CAS.Core.Utilities
Imports Cylaza.Sysatro.PdfGenerator
Imports SautinSoft
Imports System.Web

Partial Public Class EMR_PrintPreview
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Builds the laser hair removal print page. It reads the HTML template, fills the heading,
    ''' then builds the Details markup from the record, medicine and treatment tables for the
    ''' doctor, patient, visit and hospital given in the request and session.
    ''' </summary>
    Private Sub LoadLaserHairRemovalPrint()
        ' bsLaserHairRemoval is created here, but every lookup below goes through bsDoctor.
        Dim bsLaserHairRemoval As New Cylaza.Sysatro.CAS.Domain.AntenatalBLL
        Dim bsDoctor As Cylaza.Sysatro.CAS.Domain.DoctorBLL
        ' dt holds the single record for the visit, dtM the medicine list, and dtTreat (declared
        ' later in each branch) the treatment sessions.
        Dim dt, dtt, dtM As DataTable
        Dim stTable As String
        Dim genFunction As New GenFunction
        Dim dtt1 As New DataTable
        Dim strURL As New StringBuilder
        Dim dttemp As New DataTable
        Dim sr As StreamReader
        Dim userName As String = ""
        ' bsDoctor serves all three lookups. Each lookup is called with the same DoCode, PT_NO and
        ' visitno request values and the HoCode session value, plus an opnkey that is either empty
        ' or taken from the request.
        bsDoctor = New Cylaza.Sysatro.CAS.Domain.DoctorBLL()
        ' dt and dtM start as empty tables, but both are replaced by lookup results before any row
        ' is read.
        dt = New DataTable()
        dtM = New DataTable()
        strURL.Append("")
        Try
            ' The title is set before the template is read, so it is already in place if a later
            ' step throws into the catch.
            spTitle.InnerText = "Laser Hair Removal"
            Dim strDirectoryPath As String
            ' The template is read from html\LaserHairRemoval.html under the application root. A
            ' missing file throws on OpenText and ends up in the catch below.
            strDirectoryPath = Server.MapPath("~") & "\html\"
            ' The file name is appended directly to the directory string built above, so the
            ' directory must keep its trailing backslash.
            Dim oPrintTemplate As New FileInfo(strDirectoryPath & "LaserHairRemoval.html")
            ' OpenText reads the file as UTF-8, and the whole template is held in memory as one
            ' string.
            sr = oPrintTemplate.OpenText()
            ' The template is HTML-decoded before any placeholder is replaced, so entities in the
            ' file become literal characters, while the inserted values stay encoded.
            stTable = Server.HtmlDecode(sr.ReadToEnd())
            ' The reader is closed as soon as the text is in stTable, before any placeholder work
            ' starts.
            sr.Close()
            ' The hospital information and the patient details are applied to the template before
            ' the heading and details placeholders are filled.
            genFunction.HospitalInformation(stTable, "")
            Call PatientDetails(stTable)
            ' String.Replace substitutes every occurrence of [Heading]. A template without that
            ' token is left unchanged and raises no error.
            stTable = stTable.Replace("[Heading]", "Laser Hair Removal")
            ' strSymptoms is scratch space. It first holds each free-text block in turn, then
            ' accumulates the Yes/No rows for General Information.
            Dim strSymptoms As String = String.Empty
            Dim strIVE As String
            ' sbSymptoms gathers all the markup that later replaces [Details]: the DivMain box
            ' first, then the optional Treatment box.
            Dim sbSymptoms As New StringBuilder
            Dim sbDetails As New StringBuilder
            ' The request must carry opnkey, even as an empty value. If the key is missing,
            ' Request returns Nothing and Length throws; the catch below only logs that, so the
            ' print area stays empty. An empty opnkey runs this branch, which passes an empty key
            ' to each lookup.
            If Request("opnkey").Length = 0 Then
                ' An empty string is passed as the last argument, so this lookup is not narrowed
                ' by an opnkey.
                dt = bsDoctor.GetLaserTreatmentDetails(Request("DoCode"), Request("PT_NO"), Request("visitno"), Session("HoCode"), "")
                ' With no record, a blank row is added so that Rows(0) exists. Its columns hold
                ' DBNull unless defaults are set, so every text block is skipped, the three Yes/No
                ' flags print No and Diabetes prints None.
                If dt.Rows.Count = 0 Then
                    dtt1.Clear()
                    dt.Rows.Add(dt.NewRow())
                Else
                    ' Clearing dtt1 does not touch dt, so a first row with a null OPN_KEY still
                    ' has its fields printed below.
                    If dt.Columns.Contains("OPN_KEY") AndAlso IsDBNull(dt.Rows(0)("OPN_KEY")) Then
                        dtt1.Clear()
                    End If
                End If
                ' DivMain and its table are opened here and closed just before the Treatment
                ' lookup. Every row appended in between lands inside that table.
                sbSymptoms.AppendLine("<div id='DivMain' class='FLM10 TSDashBoard LGBorder ' style='width: 100%;padding:6px;box-sizing:border-box;'>")
                sbSymptoms.AppendLine("<table style='width:100%;border:none;' cellspacing='0' cellpadding='0'>")
                ' IIf evaluates both arms, so the encoded text is built even when the column is
                ' null. The leading "" & keeps that working, because VB concatenation turns DBNull
                ' into an empty string.
                strSymptoms = IIf(IsDBNull(dt.Rows(0)("EARLIER_SESSION")), "", "<tr><td style='white-space: pre-wrap;word-wrap: break-word;    padding-top: 5px;' >" & HttpUtility.HtmlEncode("" & dt.Rows(0)("EARLIER_SESSION")) & "</td></tr>")
                ' A non-null field adds a subtitle row followed by its text row. For example,
                ' EARLIER_SESSION "3 sessions" prints the Earlier Session Taken heading and then
                ' "3 sessions"; a null field adds neither.
                If strSymptoms <> String.Empty Then
                    sbSymptoms.AppendLine("<tr><td  class='PrintSubTitle' style='text-transform: capitalize !important;'>Earlier Session Taken</td></tr>")
                    sbSymptoms.AppendLine(strSymptoms)
                End If
                strSymptoms = String.Empty
                ' The last-session text follows the same rule, and pre-wrap keeps any line breaks
                ' stored in the field visible on the printout.
                strSymptoms = IIf(IsDBNull(dt.Rows(0)("LAST_SESSION")), "", "<tr><td style='white-space: pre-wrap;word-wrap: break-word;    padding-top: 5px;' >" & HttpUtility.HtmlEncode("" & dt.Rows(0)("LAST_SESSION")) & "</td></tr>")
                If strSymptoms <> String.Empty Then
                    sbSymptoms.AppendLine("<tr><td  class='PrintSubTitle' style='text-transform: capitalize !important;'>Last Session Taken</td></tr>")
                    sbSymptoms.AppendLine(strSymptoms)
                End If
                strSymptoms = String.Empty
                ' The herpes simplex history prints only when the column is not null. An empty
                ' string still produces the heading with an empty row beneath it.
                strSymptoms = IIf(IsDBNull(dt.Rows(0)("HERPES_SIMPLEX")), "", "<tr><td style='white-space: pre-wrap;word-wrap: break-word;    padding-top: 5px;' >" & HttpUtility.HtmlEncode("" & dt.Rows(0)("HERPES_SIMPLEX")) & "</td></tr>")
                If strSymptoms <> String.Empty Then
                    sbSymptoms.AppendLine("<tr><td  class='PrintSubTitle' style='text-transform: capitalize !important;'>H/O Herpes Simplex</td></tr>")
                    sbSymptoms.AppendLine(strSymptoms)
                End If
                strSymptoms = String.Empty
                ' The epilepsy history uses the same null-only check, so its position relative to
                ' the other text blocks is fixed by this order.
                strSymptoms = IIf(IsDBNull(dt.Rows(0)("EPILEPSY")), "", "<tr><td style='white-space: pre-wrap;word-wrap: break-word;    padding-top: 5px;' >" & HttpUtility.HtmlEncode("" & dt.Rows(0)("EPILEPSY")) & "</td></tr>")
                If strSymptoms <> String.Empty Then
                    sbSymptoms.AppendLine("<tr><td  class='PrintSubTitle' style='text-transform: capitalize !important;'>H/O Epilepsy</td></tr>")
                    sbSymptoms.AppendLine(strSymptoms)
                End If
                strSymptoms = String.Empty
                ' The keloidal column is read by its exact name, so the result must contain
                ' KELOIDAL_TENDANCY or the row lookup throws into the catch.
                strSymptoms = IIf(IsDBNull(dt.Rows(0)("KELOIDAL_TENDANCY")), "", "<tr><td style='white-space: pre-wrap;word-wrap: break-word;    padding-top: 5px;' >" & HttpUtility.HtmlEncode("" & dt.Rows(0)("KELOIDAL_TENDANCY")) & "</td></tr>")
                If strSymptoms <> String.Empty Then
                    sbSymptoms.AppendLine("<tr><td  class='PrintSubTitle' style='text-transform: capitalize !important;'>H/O Keloidal Tendency</td></tr>")
                    sbSymptoms.AppendLine(strSymptoms)
                End If
                strSymptoms = String.Empty
                ' strIVE holds the printable label for one flag at a time and is reset before each
                ' flag is read.
                strIVE = String.Empty
                ' Only "Y" prints Yes; null or any other value prints No. This row is therefore
                ' always written, and strSymptoms is never empty from here on.
                If Not IsDBNull(dt.Rows(0)("PREGNENT")) Then
                    ' Only the exact string "Y" counts. A stored "Y " with a trailing space, or
                    ' "Yes", prints No.
                    If dt.Rows(0)("PREGNENT").ToString() = "Y" Then
                        strIVE = "Yes"
                    Else
                        strIVE = "No"
                    End If
                Else
                    strIVE = "No"
                End If
                If strIVE <> String.Empty Then
                    ' Labels and values here come from fixed literals rather than the database, so
                    ' they are concatenated without HtmlEncode.
                    strSymptoms = strSymptoms + "<tr><td>Pregnancy:</td><td><b>" + strIVE + "</b></td></tr>"
                End If
                strIVE = String.Empty
                ' Same rule as pregnancy: only "Y" prints Yes.
                If Not IsDBNull(dt.Rows(0)("ABNORMAL_BLEEDING")) Then
                    ' The bleeding flag maps to Yes/No in the same way. Its row follows Pregnancy
                    ' in the General Information table.
                    If dt.Rows(0)("ABNORMAL_BLEEDING").ToString() = "Y" Then
                        strIVE = "Yes"
                    Else
                        strIVE = "No"
                    End If
                Else
                    strIVE = "No"
                End If
                If strIVE <> String.Empty Then
                    strSymptoms = strSymptoms + "<tr><td>Bleeding Abnormality:</td><td><b>" + strIVE + "</b></td></tr>"
                End If
                strIVE = String.Empty
                ' The psoriasis flag maps the same way, giving the third row; the row order is
                ' fixed by the order of these blocks.
                If Not IsDBNull(dt.Rows(0)("PSORIASIS")) Then
                    If dt.Rows(0)("PSORIASIS").ToString() = "Y" Then
                        strIVE = "Yes"
                    Else
                        strIVE = "No"
                    End If
                Else
                    strIVE = "No"
                End If
                If strIVE <> String.Empty Then
                    strSymptoms = strSymptoms + "<tr><td>Psoriasis:</td><td><b>" + strIVE + "</b></td></tr>"
                End If
                strIVE = String.Empty
                ' "Y" prints Stable, "N" prints UnStable, and null or any other value prints None;
                ' for example, "X" shows None.
                If Not IsDBNull(dt.Rows(0)("DIABETES")) Then
                    ' Diabetes is the only flag with three outcomes. "N" does not mean absent
                    ' here: it prints UnStable.
                    If dt.Rows(0)("DIABETES").ToString() = "Y" Then
                        strIVE = "Stable"
                    ElseIf dt.Rows(0)("DIABETES").ToString() = "N" Then
                        strIVE = "UnStable"
                    Else
                        strIVE = "None"
                    End If
                Else
                    strIVE = "None"
                End If
                If strIVE <> String.Empty Then
                    ' This is the fourth and last fixed row, so General Information always lists
                    ' Pregnancy, Bleeding Abnormality, Psoriasis and H/O Diabetes, in that order.
                    strSymptoms = strSymptoms + "<tr><td>H/O Diabetes :</td><td><b>" + strIVE + "</b></td></tr>"
                End If
                ' mediTaken builds the medication table's rows first and is later reused for the
                ' treatment rows.
                Dim mediTaken As String = String.Empty

                ' The medicine lookup takes the same identifiers as the record lookup, so both
                ' describe the same visit.
                dtM = bsDoctor.GetMedicineTaken(Request("DoCode"), Request("PT_NO"), Request("visitno"), Session("HoCode"), "")
                If dtM.Rows.Count > 0 Then
                    ' The header row is added as soon as any row comes back. A list with no
                    ' MED_TAKEN 'Y' rows, or with a null OPN_KEY in its first row, still prints
                    ' the heading and a table with no medicines.
                    mediTaken = mediTaken + "<tr><td class='TableHead' style='width:10%;'  >Slno</td>"
                    mediTaken = mediTaken + "<td class='TableHead' style='width:90%;'>Medicine</td></tr>"
                    ' The empty Then part means a null OPN_KEY in the first row skips the listing
                    ' and keeps only the header row.
                    If dtM.Columns.Contains("OPN_KEY") AndAlso IsDBNull(dtM.Rows(0)("OPN_KEY")) Then
                    Else
                        ' The filter matches MED_TAKEN exactly equal to 'Y'. Rows with 'N', null
                        ' or other values are dropped before numbering.
                        If dtM.Select("MED_TAKEN='Y'").Count > 0 Then
                            ' CopyToDataTable throws when it is given no rows, so the Count check
                            ' above must stay in front of it. The loop numbers the rows from 1
                            ' after filtering; for example, the 2nd and 5th fetched rows print as
                            ' 1 and 2.
                            dtM = dtM.Select("MED_TAKEN='Y'").CopyToDataTable()
                            For mk As Integer = 0 To dtM.Rows.Count - 1
                                mediTaken = mediTaken + "<tr><td>" & mk + 1 & "</td>"
                                ' A null MED_DESC prints as an empty cell, because DBNull.ToString
                                ' returns an empty string.
                                mediTaken = mediTaken + "<td>" & HttpUtility.HtmlEncode(dtM.Rows(mk)("MED_DESC").ToString()) & "</td></tr>"
                            Next
                        End If
                    End If
                End If
                ' strSymptoms always holds the Yes/No rows here, so General Information always
                ' prints. The medication table appears only inside this block, and only when
                ' mediTaken is not empty.
                If strSymptoms <> String.Empty Then
                    sbSymptoms.AppendLine("<tr><td class='PrintSubTitle' style='text-transform: capitalize !important;'><span>General Information</span></td></tr>")
                    ' The flag rows sit in their own bordered box nested in a row of the DivMain
                    ' table.
                    sbSymptoms.AppendLine("<tr><td><div class='W40 FLM10 TSDashBoard LGBorder '><table >" + strSymptoms + "</table></div></td></tr>")
                    If mediTaken <> String.Empty Then
                        sbSymptoms.AppendLine("<tr><td  class='PrintSubTitle' style='text-transform: capitalize !important;'>Medication (in last 6 months)</td></tr>")
                        ' The medication box follows General Information in the same outer table,
                        ' and its closing td and tr are written on the next line.
                        sbSymptoms.AppendLine("<tr><td><div class='W40  LGBorder '><table style='width:99%;' class='TableData FS11 TableDataHover'>" + mediTaken + "</table></div>")
                        sbSymptoms.AppendLine("  </td></tr>")
                    End If
                End If
                ' DivMain is closed before the Treatment block, so the treatment table sits in its
                ' own div after it.
                sbSymptoms.AppendLine("</table>")
                ' After this line sbSymptoms holds one complete, closed DivMain block whatever the
                ' data held.
                sbSymptoms.AppendLine("</div>")
                Dim dtTreat As DataTable
                ' Treatment rows come from a separate lookup, so a visit can print treatment
                ' sessions even when its record lookup returned nothing.
                dtTreat = bsDoctor.GetTreatmentDetails(Request("DoCode"), Request("PT_NO"), Request("visitno"), Session("HoCode"), "")
                ' With zero treatment rows, nothing after DivMain is written and [Details] holds
                ' only that block.
                If dtTreat.Rows.Count > 0 Then
                    ' Only the first row's OPN_KEY is checked. When it is null, the whole
                    ' Treatment section is left out.
                    If dtTreat.Columns.Contains("OPN_KEY") AndAlso IsDBNull(dtTreat.Rows(0)("OPN_KEY")) Then
                    Else
                        ' mediTaken still holds the medication table at this point, so it is
                        ' cleared before the treatment rows reuse it.
                        mediTaken = String.Empty
                        mediTaken = mediTaken + "<tr><td class='TableHead' style='width:5%;'  >Slno</td>"
                        mediTaken = mediTaken + "<td class='TableHead' style='width:7%;'>Date</td>"
                        mediTaken = mediTaken + "<td class='TableHead' style='width:10%;'>Fluence</td>"
                        mediTaken = mediTaken + "<td class='TableHead' style='width:10%;'>Pulse Width</td>"
                        mediTaken = mediTaken + "<td class='TableHead' style='width:20%;'>Treatment Area</td>"
                        mediTaken = mediTaken + "<td class='TableHead' style='width:20%;'>Side Effects</td>"
                        mediTaken = mediTaken + "<td class='TableHead' style='width:30%;'>Remarks</td></tr>"

                        ' Slno is taken from the data, not counted by the loop as the medication
                        ' numbers are.
                        For k As Integer = 0 To dtTreat.Rows.Count - 1
                            mediTaken = mediTaken + "<tr><td style='width:3%;    vertical-align: top;'>" + HttpUtility.HtmlEncode(dtTreat.Rows(k)("Slno").ToString()) + "</td>"
                            ' TrDate is joined with "" so that a null date prints empty.
                            mediTaken = mediTaken + "<td style='width:7%;    vertical-align: top;'>" & HttpUtility.HtmlEncode("" & dtTreat.Rows(k)("TrDate")) & "</td>"
                            ' Fluence and PulseWidth print exactly as stored, with nulls as empty
                            ' cells, and nothing is formatted or converted.
                            mediTaken = mediTaken + "<td style='width:10%;    vertical-align: top;    vertical-align: top;'>" + HttpUtility.HtmlEncode(dtTreat.Rows(k)("Fluence").ToString()) + "</td>"
                            mediTaken = mediTaken + "<td style='width:10%;    vertical-align: top;'>" + HttpUtility.HtmlEncode(dtTreat.Rows(k)("PulseWidth").ToString()) + "</td>"
                            ' Treatment area and side effects wrap at any character, so long
                            ' unbroken text stays inside their 20% columns.
                            mediTaken = mediTaken + "<td style='width:20%;    vertical-align: top;white-space: normal;word-break: break-word;'>" + HttpUtility.HtmlEncode(dtTreat.Rows(k)("Treatmentarea").ToString()) + "</td>"
                            mediTaken = mediTaken + "<td style='width:20%;    vertical-align: top;white-space: normal;word-break: break-word;'>" + HttpUtility.HtmlEncode(dtTreat.Rows(k)("SideEffect").ToString()) + "</td>"
                            ' Remark text sits in a div limited to 90% of its cell, with hidden
                            ' overflow and an ellipsis.
                            mediTaken = mediTaken + "<td style='width:30%;    vertical-align: top;white-space: normal;word-break: break-word;'><div style=' width: 90%;max-width: 90%;overflow: hidden;text-overflow: ellipsis !important;'>" + HttpUtility.HtmlEncode(dtTreat.Rows(k)("Remark").ToString()) + "<div/></td></tr>"

                        Next
                        ' The Treatment box is appended after DivMain closes, so it becomes a
                        ' sibling block in the [Details] markup.
                        sbSymptoms.AppendLine("<div class='FLM10 TSDashBoard LGBorder ' style='width: 100%;padding:6px;box-sizing:border-box;'>")
                        sbSymptoms.AppendLine("<span class='PrintSubTitle' style='text-transform: capitalize !important;'>" + "Treatment" + "</span>")
                        ' The header row and all data rows are placed directly after the opening
                        ' table tag, and the table is closed on the next line.
                        sbSymptoms.AppendLine("<table class='TableData FS11 TableDataHover' style='width:100%;' cellspacing='0' cellpadding='0'>" + mediTaken)
                        sbSymptoms.AppendLine("</table>")
                        sbSymptoms.AppendLine("</div>")
                    End If
                End If
            Else

                ' Same layout as the branch above, with opnkey passed to every lookup and a small
                ' top margin on the inner boxes.
                dt = bsDoctor.GetLaserTreatmentDetails(Request("DoCode"), Request("PT_NO"), Request("visitno"), Session("HoCode"), Request("opnkey"))
                ' As in the first branch, a missing record becomes one blank row so that the
                ' Rows(0) reads below cannot fail.
                If dt.Rows.Count = 0 Then
                    dtt1.Clear()
                    dt.Rows.Add(dt.NewRow())
                Else
                    If dt.Columns.Contains("OPN_KEY") AndAlso IsDBNull(dt.Rows(0)("OPN_KEY")) Then
                        dtt1.Clear()
                    End If
                End If
                ' From here the markup matches the first branch, except for the margin-top styles
                ' on the two inner boxes.
                sbSymptoms.AppendLine("<div id='DivMain' class='FLM10 TSDashBoard LGBorder ' style='width: 100%;padding:6px;box-sizing:border-box;'>")
                sbSymptoms.AppendLine("<table style='width:100%;border:none;' cellspacing='0' cellpadding='0'>")
                strSymptoms = IIf(IsDBNull(dt.Rows(0)("EARLIER_SESSION")), "", "<tr><td style='white-space: pre-wrap;word-wrap: break-word;    padding-top: 5px;' >" & HttpUtility.HtmlEncode("" & dt.Rows(0)("EARLIER_SESSION")) & "</td></tr>")
                If strSymptoms <> String.Empty Then
                    sbSymptoms.AppendLine("<tr><td  class='PrintSubTitle' style='text-transform: capitalize !important;'>Earlier Session Taken</td></tr>")
                    sbSymptoms.AppendLine(strSymptoms)
                End If
                strSymptoms = String.Empty
                ' Each text block again prints only for a non-null column, in the order earlier,
                ' last, herpes, epilepsy, keloidal.
                strSymptoms = IIf(IsDBNull(dt.Rows(0)("LAST_SESSION")), "", "<tr><td style='white-space: pre-wrap;word-wrap: break-word;    padding-top: 5px;' >" & HttpUtility.HtmlEncode("" & dt.Rows(0)("LAST_SESSION")) & "</td></tr>")
                If strSymptoms <> String.Empty Then
                    sbSymptoms.AppendLine("<tr><td  class='PrintSubTitle' style='text-transform: capitalize !important;'>Last Session Taken</td></tr>")
                    sbSymptoms.AppendLine(strSymptoms)
                End If
                strSymptoms = String.Empty
                strSymptoms = IIf(IsDBNull(dt.Rows(0)("HERPES_SIMPLEX")), "", "<tr><td style='white-space: pre-wrap;word-wrap: break-word;    padding-top: 5px;' >" & HttpUtility.HtmlEncode("" & dt.Rows(0)("HERPES_SIMPLEX")) & "</td></tr>")
                If strSymptoms <> String.Empty Then
                    sbSymptoms.AppendLine("<tr><td  class='PrintSubTitle' style='text-transform: capitalize !important;'>H/O Herpes Simplex</td></tr>")
                    sbSymptoms.AppendLine(strSymptoms)
                End If
                strSymptoms = String.Empty
                strSymptoms = IIf(IsDBNull(dt.Rows(0)("EPILEPSY")), "", "<tr><td style='white-space: pre-wrap;word-wrap: break-word;    padding-top: 5px;' >" & HttpUtility.HtmlEncode("" & dt.Rows(0)("EPILEPSY")) & "</td></tr>")
                If strSymptoms <> String.Empty Then
                    sbSymptoms.AppendLine("<tr><td  class='PrintSubTitle' style='text-transform: capitalize !important;'>H/O Epilepsy</td></tr>")
                    sbSymptoms.AppendLine(strSymptoms)
                End If
                strSymptoms = String.Empty
                strSymptoms = IIf(IsDBNull(dt.Rows(0)("KELOIDAL_TENDANCY")), "", "<tr><td style='white-space: pre-wrap;word-wrap: break-word;    padding-top: 5px;' >" & HttpUtility.HtmlEncode("" & dt.Rows(0)("KELOIDAL_TENDANCY")) & "</td></tr>")
                If strSymptoms <> String.Empty Then
                    sbSymptoms.AppendLine("<tr><td  class='PrintSubTitle' style='text-transform: capitalize !important;'>H/O Keloidal Tendency</td></tr>")
                    sbSymptoms.AppendLine(strSymptoms)
                End If
                strSymptoms = String.Empty
                strIVE = String.Empty
                ' The flag mapping is unchanged: exact "Y" gives Yes, anything else gives No, so
                ' these rows always print.
                If Not IsDBNull(dt.Rows(0)("PREGNENT")) Then
                    If dt.Rows(0)("PREGNENT").ToString() = "Y" Then
                        strIVE = "Yes"
                    Else
                        strIVE = "No"
                    End If
                Else
                    strIVE = "No"
                End If
                If strIVE <> String.Empty Then
                    strSymptoms = strSymptoms + "<tr><td>Pregnancy:</td><td><b>" + strIVE + "</b></td></tr>"
                End If
                strIVE = String.Empty
                If Not IsDBNull(dt.Rows(0)("ABNORMAL_BLEEDING")) Then
                    If dt.Rows(0)("ABNORMAL_BLEEDING").ToString() = "Y" Then
                        strIVE = "Yes"
                    Else
                        strIVE = "No"
                    End If
                Else
                    strIVE = "No"
                End If
                If strIVE <> String.Empty Then
                    strSymptoms = strSymptoms + "<tr><td>Bleeding Abnormality:</td><td><b>" + strIVE + "</b></td></tr>"
                End If
                strIVE = String.Empty
                If Not IsDBNull(dt.Rows(0)("PSORIASIS")) Then
                    If dt.Rows(0)("PSORIASIS").ToString() = "Y" Then
                        strIVE = "Yes"
                    Else
                        strIVE = "No"
                    End If
                Else
                    strIVE = "No"
                End If
                If strIVE <> String.Empty Then
                    strSymptoms = strSymptoms + "<tr><td>Psoriasis:</td><td><b>" + strIVE + "</b></td></tr>"
                End If
                strIVE = String.Empty
                ' Diabetes again maps "Y" to Stable, "N" to UnStable and anything else to None.
                If Not IsDBNull(dt.Rows(0)("DIABETES")) Then
                    If dt.Rows(0)("DIABETES").ToString() = "Y" Then
                        strIVE = "Stable"
                    ElseIf dt.Rows(0)("DIABETES").ToString() = "N" Then
                        strIVE = "UnStable"
                    Else
                        strIVE = "None"
                    End If
                Else
                    strIVE = "None"
                End If
                If strIVE <> String.Empty Then
                    strSymptoms = strSymptoms + "<tr><td>H/O Diabetes :</td><td><b>" + strIVE + "</b></td></tr>"
                End If
                ' mediTaken is declared separately in each branch, so nothing carries over from
                ' the branch that did not run.
                Dim mediTaken As String = String.Empty


                ' Same header and MED_TAKEN filtering rules as the medication list in the first
                ' branch.
                dtM = bsDoctor.GetMedicineTaken(Request("DoCode"), Request("PT_NO"), Request("visitno"), Session("HoCode"), Request("opnkey"))
                If dtM.Rows.Count > 0 Then
                    mediTaken = mediTaken + "<tr><td class='TableHead' style='width:10%;'  >Slno</td>"
                    mediTaken = mediTaken + "<td class='TableHead' style='width:90%;'>Medicine</td></tr>"
                    If dtM.Columns.Contains("OPN_KEY") AndAlso IsDBNull(dtM.Rows(0)("OPN_KEY")) Then
                    Else
                        ' CopyToDataTable stays behind this Count check, because it throws when
                        ' there are no matching rows.
                        If dtM.Select("MED_TAKEN='Y'").Count > 0 Then
                            dtM = dtM.Select("MED_TAKEN='Y'").CopyToDataTable()
                            For mk As Integer = 0 To dtM.Rows.Count - 1
                                ' The numbers restart at 1 after filtering, so gaps left by
                                ' dropped rows never show.
                                mediTaken = mediTaken + "<tr><td>" & mk + 1 & "</td>"
                                mediTaken = mediTaken + "<td>" & HttpUtility.HtmlEncode(dtM.Rows(mk)("MED_DESC").ToString()) & "</td></tr>"
                            Next
                        End If
                    End If
                End If
                If strSymptoms <> String.Empty Then
                    sbSymptoms.AppendLine("<tr><td class='PrintSubTitle' style='text-transform: capitalize !important;'><span>General Information</span></td></tr>")
                    ' Apart from the 2px top margin, this box matches the first branch's General
                    ' Information box.
                    sbSymptoms.AppendLine("<tr><td><div class='W40 FLM10 TSDashBoard LGBorder ' style='margin-top:2px;'><table >" + strSymptoms + "</table></div></td></tr>")
                    If mediTaken <> String.Empty Then
                        sbSymptoms.AppendLine("<tr><td  class='PrintSubTitle' style='text-transform: capitalize !important;'>Medication (in last 6 months)</td></tr>")
                        sbSymptoms.AppendLine("<tr><td><div class='W40  LGBorder '  style='margin-top:2px;'><table style='width:99%;' class='TableData FS11 TableDataHover'>" + mediTaken + "</table></div>")
                        sbSymptoms.AppendLine("  </td></tr>")
                    End If
                End If

                sbSymptoms.AppendLine("</table>")
                sbSymptoms.AppendLine("</div>")
                Dim dtTreat As DataTable
                ' Treatment rows for this opnkey. The null OPN_KEY check and the mediTaken reset
                ' from the first branch apply here as well.
                dtTreat = bsDoctor.GetTreatmentDetails(Request("DoCode"), Request("PT_NO"), Request("visitno"), Session("HoCode"), Request("opnkey"))
                If dtTreat.Rows.Count > 0 Then
                    ' A null OPN_KEY in the first treatment row drops the whole Treatment section
                    ' for this key, even if later rows have values.
                    If dtTreat.Columns.Contains("OPN_KEY") AndAlso IsDBNull(dtTreat.Rows(0)("OPN_KEY")) Then
                    Else
                        mediTaken = String.Empty
                        mediTaken = mediTaken + "<tr><td class='TableHead' style='width:5%;'  >Slno</td>"
                        mediTaken = mediTaken + "<td class='TableHead' style='width:7%;'>Date</td>"
                        mediTaken = mediTaken + "<td class='TableHead' style='width:10%;'>Fluence</td>"
                        mediTaken = mediTaken + "<td class='TableHead' style='width:10%;'>Pulse Width</td>"
                        mediTaken = mediTaken + "<td class='TableHead' style='width:20%;'>Treatment Area</td>"
                        mediTaken = mediTaken + "<td class='TableHead' style='width:20%;'>Side Effects</td>"
                        mediTaken = mediTaken + "<td class='TableHead' style='width:30%;'>Remarks</td></tr>"

                        ' Slno, TrDate and the other columns are read by name, so each must exist
                        ' in the result or the loop throws into the catch.
                        For k As Integer = 0 To dtTreat.Rows.Count - 1
                            mediTaken = mediTaken + "<tr><td style='width:3%;    vertical-align: top;'>" + HttpUtility.HtmlEncode(dtTreat.Rows(k)("Slno").ToString()) + "</td>"
                            mediTaken = mediTaken + "<td style='width:7%;    vertical-align: top;'>" & HttpUtility.HtmlEncode("" & dtTreat.Rows(k)("TrDate")) & "</td>"
                            mediTaken = mediTaken + "<td style='width:10%;    vertical-align: top;    vertical-align: top;'>" + HttpUtility.HtmlEncode(dtTreat.Rows(k)("Fluence").ToString()) + "</td>"
                            mediTaken = mediTaken + "<td style='width:10%;    vertical-align: top;'>" + HttpUtility.HtmlEncode(dtTreat.Rows(k)("PulseWidth").ToString()) + "</td>"
                            mediTaken = mediTaken + "<td style='width:20%;    vertical-align: top;white-space: normal;word-break: break-word;'>" + HttpUtility.HtmlEncode(dtTreat.Rows(k)("Treatmentarea").ToString()) + "</td>"
                            mediTaken = mediTaken + "<td style='width:20%;    vertical-align: top;white-space: normal;word-break: break-word;'>" + HttpUtility.HtmlEncode(dtTreat.Rows(k)("SideEffect").ToString()) + "</td>"
                            mediTaken = mediTaken + "<td style='width:30%;    vertical-align: top;white-space: normal;word-break: break-word;'><div style=' width: 90%;max-width: 90%;overflow: hidden;text-overflow: ellipsis !important;'>" + HttpUtility.HtmlEncode(dtTreat.Rows(k)("Remark").ToString()) + "<div/></td></tr>"

                        Next
                        ' The Treatment box is again appended only after DivMain is closed, so
                        ' both branches give the same block order.
                        sbSymptoms.AppendLine("<div class='FLM10 TSDashBoard LGBorder ' style='width: 100%;padding:6px;box-sizing:border-box;'>")
                        sbSymptoms.AppendLine("<span class='PrintSubTitle' style='text-transform: capitalize !important;'>" + "Treatment" + "</span>")
                        sbSymptoms.AppendLine("<table class='TableData FS11 TableDataHover' style='width:100%;' cellspacing='0' cellpadding='0'>" + mediTaken)
                        sbSymptoms.AppendLine("</table>")
                        sbSymptoms.AppendLine("</div>")
                    End If
                End If
            End If

            ' [Details] is filled last, once the chosen branch has finished building sbSymptoms.
            ' The result goes into InnerHtml as raw markup, which is why every database value
            ' above passes through HtmlEncode first.
            stTable = stTable.Replace("[Details]", sbSymptoms.ToString())
            ' PrintAreaDiv is assigned only on success. Any earlier failure leaves it with
            ' whatever markup it already had.
            PrintAreaDiv.InnerHtml = stTable
        Catch ex As Exception
            ' The exception is logged with the method name, message and raw URL and is not
            ' rethrown, so the page still renders, just without the print content.
            genFunction.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

End Class
