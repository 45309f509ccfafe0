Imports System.Data
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports Cylaza.Mediware.CAS.Domain
Imports Cylaza.Mediware.CAS.Core
Imports System.Collections.Generic
Imports System.Web.UI.WebControls
Imports System.Globalization
Imports System.Text
Imports System.Web.Services

Partial Public Class CSSD_CSSDSchedule
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' On the first request only, hides the master page's hospital address label, runs the session
    ''' check and binds the machine grid; postbacks skip all three, so the grid keeps its view-state
    ''' data. The session check runs before any data is loaded.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        If Not IsPostBack Then
            ' Setting visibility to hidden keeps the label's space in the layout, unlike
            ' display:none; the padding is applied to the same hidden element.
            DirectCast(Master.FindControl("lblHospitalAddress"), HtmlGenericControl).Style.Add("visibility", "hidden")
            DirectCast(Master.FindControl("lblHospitalAddress"), HtmlGenericControl).Style.Add("padding", "2px")
            Dim objGen As New GenFunction
            objGen.CheckSession()
            FillMachines()


        End If
    End Sub
    ''' <summary>
    ''' Binds grdMachines to the table returned by CssdBLL.GetMachines for the fixed arguments "C"
    ''' and an empty string. It runs only from Page_Load's first-request branch.
    ''' </summary>
    Private Sub FillMachines()
        Dim objBLL As New Cylaza.Mediware.CAS.Domain.CssdBLL
        Dim dtMachines As New DataTable
        dtMachines = objBLL.GetMachines("C", "")
        grdMachines.DataSource = dtMachines
        grdMachines.DataBind()

    End Sub

    ''' <summary>
    ''' Page method called from client script. It reads the keys Date, Machines, Page and
    ''' DisplayCount from paramData and returns an HTML fragment of slot columns, one per schedule
    ''' row on the requested page. Instead of HTML it can return "No Machine Selected" or the
    ''' failure text. A missing key raises KeyNotFoundException, which the Try below catches.
    ''' Because the method is Shared, it reads the hospital code through
    ''' HttpContext.Current.Session.
    ''' </summary>
    <WebMethod()> _
    Public Shared Function FillMachineSchedule(ByVal paramData As Dictionary(Of String, String)) As String

        Dim oBLL As New Cylaza.Mediware.CAS.Domain.CssdBLL
        Dim objGen As New GenFunction
        Dim Dt As New DataTable

        Dim sresult As New StringBuilder
        Dim nTimeSlot As Integer = 0
        Dim nSlots As Integer
        Dim dSlotDateTime As DateTime
        Dim nDisplayCount As Integer

        Dim nTotalMachines As Integer
        Dim nCurrentPage As Integer
        Dim nCurrentCount As Integer = 0
        Dim Result As String
        Dim nTotalCount As Integer
        Dim sslotclick As String = ""

        Dim nSlotCount As Integer = 0
        nCurrentPage = 0
        Dim Slotname As String
        nSlots = 0
        Dim dFromDate As Date
        Try
            ' An empty date and an unparseable dd/MM/yyyy date both fall back to today, so the
            ' method always renders some single day.
            If paramData("Date") = "" Then
                dFromDate = Date.Today
            Else
                If Not objGen.ConvertToDate(paramData("Date"), dFromDate, "dd/MM/yyyy") Then
                    dFromDate = Date.Today
                End If
            End If
            ' en-GB is day-first, and its format info is used further down to parse the
            ' "dd/MM/yyyy HH:mm" string rebuilt for each slot.
            Dim enGB As System.Globalization.CultureInfo = Globalization.CultureInfo.CreateSpecificCulture("en-GB")

            Dim dtf As System.Globalization.DateTimeFormatInfo = enGB.DateTimeFormat


            ' The same date is passed as both bounds, so only one day's schedules come back. Each
            ' returned row is treated as one machine column.
            Dt = oBLL.GetScheduleForMachine(paramData("Machines"), dFromDate, dFromDate, CType(System.Web.HttpContext.Current.Session("HoCode"), String))


            ' With no rows this returns before any paging values are read, so Page and
            ' DisplayCount are not needed in that case.
            If Dt.Rows.Count = 0 Then
                Result = "No Machine Selected"
                Return Result
            Else
                nTotalMachines = Dt.Rows.Count
                ' The dictionary values are strings assigned to Integers by implicit conversion.
                ' Non-numeric text throws here and ends up in the failure message.
                nCurrentPage = paramData("Page")
                nDisplayCount = paramData("DisplayCount")
                Dim strtimestring As String
                For Each row As DataRow In Dt.Rows
                    '  ScheduleCode, DocCode, DocName, Speciality, ScheduleTitle, DateString, FromTime, ToTime, BreakStartTime, 
                    ' BreakEndTime, SlotDuation, BlockReason, MachineCode, MachineName
                    nCurrentCount = nCurrentCount + 1

                    ' Rows are numbered from 1, and page p with size n shows rows p*n+1 through
                    ' p*n+n. For example, Page=1 and DisplayCount=7 render rows 8 to 14, and every
                    ' other row is only counted.
                    If (nCurrentCount >= (nCurrentPage * nDisplayCount) + 1) And (nCurrentCount < (nCurrentPage * nDisplayCount) + 1 + nDisplayCount) Then
                        nTotalCount = IIf(nTotalMachines < nDisplayCount, nTotalMachines, nDisplayCount)
                        dSlotDateTime = CType(row("FromTime"), Date)
                        ' Column width is an integer percentage. With 3 machines and DisplayCount
                        ' 7 each column gets Int(100/3)=33%; with 15 machines it gets
                        ' Int(100/7)=14%.
                        sresult.Append("<div class='divDocOuter' style='width:" & IIf(nTotalMachines < nDisplayCount, Int((100 / nTotalMachines)), Int((100 / nDisplayCount))) & "%'>")
                        sresult.AppendLine("<div title='" + System.Web.HttpUtility.HtmlEncode(StrConv(row("MachineName"), VbStrConv.ProperCase)) + "' class='DoctorHead'>" + System.Web.HttpUtility.HtmlEncode(StrConv(row("MachineName"), VbStrConv.ProperCase)) + "</div>")
                        ' The DocDiv id uses the row's position across all rows, not its position
                        ' within the page, so page 1 with size 7 starts at DocDiv8.
                        sresult.AppendLine("    <div class='DocDiv' id='DocDiv" & nCurrentCount & "'>")

                        ' Minutes from FromTime to ToTime divided by the slot length give the slot
                        ' count, rounded on assignment to Integer. For 09:00–12:00 with 30-minute
                        ' slots this gives 6, and the loop 0 To 6 emits 7 slots from 09:00 to
                        ' 12:00 inclusive.
                        nTimeSlot = DateDiff(DateInterval.Minute, CType(row("FromTime"), Date), CType(row("ToTime"), Date))
                        nSlots = nTimeSlot / row("SlotDuation")
                        ' The For upper bound is evaluated once when the loop starts, so later
                        ' assignments to nSlots inside the body do not change how many iterations
                        ' run.
                        For i As Integer = 0 To nSlots
                            ' The first iteration uses FromTime as is, and each later one steps
                            ' forward by one slot length.
                            If i <> 0 Then dSlotDateTime = dSlotDateTime.AddMinutes(row("SlotDuation"))
                            ' nSlotCount is never reset between machines, so data-token numbers
                            ' run on across every column rendered on this page.
                            nSlotCount = nSlotCount + 1
                            ' Takes the date from the requested day and the time from the slot,
                            ' then parses the result with the en-GB format. The schedule row's own
                            ' date part is therefore replaced before the booking lookup.
                            strtimestring = String.Format("{0} {1}", Format(dFromDate, "dd/MM/yyyy"), dSlotDateTime.ToString("HH:mm", CultureInfo.InvariantCulture))

                            Dim dSlotStart As DateTime = Convert.ToDateTime(strtimestring, dtf)
                            Dim endtime As Date = dSlotStart.AddMinutes(row("SlotDuation"))
                            ' The break test uses the slot time with FromTime's date part and is
                            ' half-open. With a 13:00–14:00 break and 30-minute slots, 13:00 and
                            ' 13:30 show as Break and 14:00 is an ordinary slot.
                            If dSlotDateTime >= row("BreakStartTime") And dSlotDateTime < row("BreakEndTime") Then
                                nTimeSlot = DateDiff(DateInterval.Minute, CType(row("BreakStartTime"), Date), CType(row("BreakEndTime"), Date))
                                nSlots = nTimeSlot / row("SlotDuation")
                                sresult.AppendLine("<div class='blue WCPer' >" & dSlotDateTime.ToString("HH:mm", CultureInfo.InvariantCulture) & " - Break</div>")

                            Else
                                ' A booked slot shows the confirm icon, the name returned for that
                                ' machine and start time, and the slot time. It also gets a
                                ' "Process Started" marker while the current time lies within the
                                ' slot.
                                If (oBLL.checkWhetherBooked(row("MachineCode").ToString(), dSlotStart)) Then

                                    Dim sPtnt As String

                                    Slotname = ""
                                    Slotname = "<img src='img/confirm.png' border='0'  class='Confirmed' />"

                                    sPtnt = oBLL.GetPersonName(row("MachineCode").ToString(), dSlotStart)
                                    Dim sstart As String
                                    sstart = ""
                                    ' Both ends are inclusive, so at exactly the slot's end time
                                    ' the marker still shows.
                                    If Date.Now >= dSlotStart And Date.Now <= endtime Then
                                        sstart = "</font> <font color='gray'> | </font> Process Started&nbsp;" & "<img style='width:20px;height:20px;position:absolute;margin-top:-3px;' src='../img/circle-loading.gif' />"
                                    Else : sstart = ""
                                    End If
                                    Slotname = Slotname + "<span style='color:navy;'  class='AppTime'> Booked By : " + System.Web.HttpUtility.HtmlEncode(StrConv(sPtnt, VbStrConv.ProperCase)) + "<font color='gray'> | </font> <font color='maroon'> Slot : " + dSlotDateTime.ToString("HH:mm", CultureInfo.InvariantCulture) + "<font color='green'>" + sstart + " </font>  </span> "


                                    ' These data attributes carry the slot details for client
                                    ' script: mode AS marks a booked slot and F a free one.
                                    ' data-date concatenates the Date directly, so it uses the
                                    ' thread culture's default date format rather than the fixed
                                    ' dd/MM/yyyy used for txtCurDate.
                                    sslotclick = sslotclick + " data-mode='AS'"
                                    sslotclick = sslotclick + " data-date='" & dFromDate & "'"
                                    sslotclick = sslotclick + " data-ecod='" & System.Web.HttpUtility.HtmlEncode(row("MachineCode").ToString()) & "'"
                                    sslotclick = sslotclick + " data-doc='" & System.Web.HttpUtility.HtmlEncode(StrConv(row("MachineName"), VbStrConv.ProperCase)) & "'"
                                    ' data-slot combines the start time and the slot length, for
                                    ' example "09:30-30".
                                    sslotclick = sslotclick + " data-slot='" & dSlotDateTime.ToString("HH:mm", CultureInfo.InvariantCulture) & "-" & row("SlotDuation").ToString() & "'"
                                    sslotclick = sslotclick + " data-token='" & nSlotCount & "'"
                                    Dim addcssclass As String = "AppEditSlot app WCPer"

                                    Dim dAppDateTime As DateTime
                                    ' EditEvent is added only when the slot's start on the
                                    ' requested day is not earlier than Date.Now; a slot starting
                                    ' this exact second still qualifies.
                                    If DateTime.TryParseExact(dFromDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) + " " + dSlotDateTime.ToString("HH:mm:ss", CultureInfo.InvariantCulture), "dd/MM/yyyy HH:mm:ss", CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal, dAppDateTime) Then
                                        If DateTime.Compare(dAppDateTime, Date.Now) >= 0 Then
                                            addcssclass = addcssclass & " EditEvent"
                                        End If
                                    End If
                                    sresult.AppendLine("<div id='AppNewSlot" & i & "' " + sslotclick + " class='" & addcssclass & "'  >" & Slotname + " ")
                                    sresult.AppendLine("</div>")

                                Else
                                    ' Free slots get the gray style, and they also get NewEvent
                                    ' when their start is not in the past, using the same rule as
                                    ' EditEvent above.
                                    Dim cssclass As String = "AppNewSlot gray WCPer"
                                    sslotclick = sslotclick + " data-mode='F'"
                                    sslotclick = sslotclick + " data-date='" & dFromDate & "'"
                                    sslotclick = sslotclick + " data-ecod='" & System.Web.HttpUtility.HtmlEncode(row("MachineCode").ToString()) & "'"
                                    sslotclick = sslotclick + " data-doc='" & System.Web.HttpUtility.HtmlEncode(StrConv(row("MachineName"), VbStrConv.ProperCase)) & "'"
                                    sslotclick = sslotclick + " data-slot='" & dSlotDateTime.ToString("HH:mm", CultureInfo.InvariantCulture) & "-" & row("SlotDuation").ToString() & "'"
                                    sslotclick = sslotclick + " data-token='" & nSlotCount & "'"
                                    Dim dAppDateTime As DateTime
                                    If DateTime.TryParseExact(dFromDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) + " " + dSlotDateTime.ToString("HH:mm:ss", CultureInfo.InvariantCulture), "dd/MM/yyyy HH:mm:ss", CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal, dAppDateTime) Then
                                        If DateTime.Compare(dAppDateTime, Date.Now) >= 0 Then
                                            cssclass = cssclass & " NewEvent"

                                        End If
                                    End If
                                    sresult.AppendLine("<div id='AppNewSlot" & i & "' " + sslotclick + " class='" & cssclass & "'  >" & dSlotDateTime.ToString("HH:mm", CultureInfo.InvariantCulture))
                                    sresult.AppendLine("</div>")
                                End If
                            End If
                            ' sslotclick is built by appending, so clearing it here stops one
                            ' slot's attributes from carrying into the next. Break slots add none.
                            sslotclick = ""


                        Next
                        ' These hidden inputs are written inside every rendered machine column, so
                        ' the fragment holds one set per displayed machine.
                        sresult.AppendLine("<input type='hidden' id='txtCurPage' value='" & nCurrentPage & "'/>")
                        ' The value is the zero-based index of the last page: 15 machines with
                        ' DisplayCount 7 give Ceiling(15/7)-1 = 2.
                        sresult.AppendLine("<input type='hidden' id='txtPageCount' value='" & Math.Ceiling(nTotalMachines / nDisplayCount) - 1 & "'/>")
                        sresult.AppendLine("<input type='hidden' id='txtCurDate' value='" & dFromDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "'/>")

                        sresult.AppendLine(" </div>")
                        sresult.AppendLine(" </div>")

                    End If
                Next

            End If
            ' Any exception above, including conversion and lookup errors, is logged with the
            ' request URL, and the caller then receives the fixed failure text instead of partial
            ' HTML.
            Result = sresult.ToString()

        Catch ex As Exception
            objGen.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            Result = "Failed to Display Machine Schedules."
        End Try
        Return (Result)
    End Function

    ''' <summary>
    ''' Registers a script block with ScriptManager, which adds the script tags itself because the
    ''' last argument is True. The optional flag only decides whether the code is wrapped in a
    ''' jQuery document-ready handler.
    ''' </summary>
    Private Sub RunScript(ByVal Script As String, Optional ByVal addScriptTag As Boolean = False)
        If addScriptTag Then
            Script = "$(document).ready(function() {   " & Script & "});"
        End If

        ' The key combines a seconds timestamp with the next value from Rnd, so two registrations
        ' in the same second normally get different keys and both are emitted.
        ScriptManager.RegisterClientScriptBlock(Page, Me.GetType(), DateTime.Now.ToString("yyyyMMddHHmmss") & Rnd(1500), Script, True)
    End Sub

    ''' <summary>
    ''' Server-side renderer that writes HTML straight to the Response. For one day it writes a
    ''' column per doctor code, each listing that code's schedule titles and blocked slot ranges,
    ''' followed by the appointment summary and the paging inputs. The Hospital argument is
    ''' overwritten from the session before it is used.
    ''' </summary>
    Private Sub FillMachineSchedule(Hospital As String, sDate As String, sMachines As String, Optional nCurrentPage As Integer = 0, Optional nDisplayCount As Integer = 7, Optional bShowScheduledDoctors As Boolean = True)
        Dim objGen As New GenFunction
        Dim oBLL As New Cylaza.Mediware.CAS.Domain.CssdBLL
        Dim oAppBLL As New Cylaza.Mediware.CAS.Domain.AppointmentBLL
        Dim dtGeneral As New DataTable
        Dim dtAppointments As New DataTable
        Dim sresult As StringBuilder
        Dim dtAllDoctors As List(Of DoctorDto)
        Dim dCurDate As Date
        Dim dFromDate As Date
        Dim nTotalDoc As Integer
        Dim lnGrpRowNo As Long = 0
        Dim lnRowNo As Long = 0
        Dim nRowNo As Integer = 1
        Dim nCurrentCount As Integer
        Dim nDispCount As Integer
        Dim sDisplayStyle As String = ""
        Dim nSlotHeight As Integer
        Dim bHasRights As Boolean = False
        Dim nAppSH As Integer = 27
        Dim sAppStyle As String
        Dim oAppRights As New Cylaza.Mediware.CAS.Core.UserRightsDto
        Dim oAppProfile As New Cylaza.Mediware.CAS.Domain.UserProfileBLL
        Dim oUserRights As New Cylaza.Mediware.CAS.Core.UserRightsDto
        Dim oToolBll As New Cylaza.Mediware.CAS.Domain.DoctorBLL
        Dim oAppBlockBLL As New Cylaza.Mediware.CAS.Domain.AppBlockBLL
        Dim dtApp As New DataTable
        Dim sDoc As String = ""
        Dim nSlots As Integer = 0

        dtAllDoctors = New List(Of DoctorDto)
        sresult = New StringBuilder

        Try

            nDispCount = nDisplayCount
            If sDate = "" Then
                dCurDate = Date.Today
            Else
                If Not objGen.ConvertToDate(sDate, dCurDate, "dd/MM/yyyy") Then
                    dCurDate = Date.Today
                End If

            End If

            Hospital = CType(Session("HoCode"), String)

            ' The schedule, appointments and slot blocks are all fetched for the same single day
            ' and the same comma-separated code list.
            dtGeneral = oBLL.GetScheduleForMachine(sMachines, dCurDate, dCurDate, CType(Session("HoCode"), String))
            dtAppointments = oAppBLL.GetAppointmentAsDt(sMachines, dCurDate, dCurDate, Hospital)
            dtApp = oAppBlockBLL.GetAppSlotBlockingForDoctor(Hospital, sMachines, dCurDate, dCurDate)
            If bShowScheduledDoctors Then
                ' Sorting by DocCode groups equal codes together, so comparing each row with the
                ' previous code (sDoc) adds each doctor once. Unsorted input could add the same
                ' doctor more than once.
                For Each row As DataRow In dtGeneral.Select("", "[DocCode]")
                    Dim doctor As New DoctorDto

                    If sDoc <> row("DocCode") Then
                        doctor.DoCode = CType(row("DocCode"), String)
                        doctor.DocName = CType(row("DocName"), String)
                        doctor.Speciality = CType(row("Speciality"), String)
                        sDoc = doctor.DoCode
                        dtAllDoctors.Add(doctor)
                    End If
                Next
            Else
                Dim MachDetails As New DoctorDto
                Dim oCri As New Criteria
                ' Turns "A,B" into "'A','B'" for the IN criterion; embedded single quotes are
                ' doubled before the commas are replaced.
                oCri.Add("DoCode", "IN", "'" & sMachines.Replace("'", "''").Replace(",", "','") & "'", "")
                dtAllDoctors = oToolBll.Retrieve(oCri)
            End If


            Dim nMachines As Integer = dtAllDoctors.Count
            sresult.Append("<div style='width:100%; overflow:auto'>")
            nCurrentCount = 0


            ' FOR SCHEDULED DOCTORS
            For Each Doctor As DoctorDto In dtAllDoctors

                nCurrentCount = nCurrentCount + 1
                ' Same paging rule as the page method: page p with size n covers items p*n+1
                ' through p*n+n.
                If (nCurrentCount >= (nCurrentPage * nDispCount) + 1) And (nCurrentCount < (nCurrentPage * nDispCount) + 1 + nDispCount) Then
                    nTotalDoc = IIf(nMachines < nDispCount, nMachines, nDispCount)
                    sresult.Append("<div class='divDocOuter' style='width:" & IIf(nMachines < nDispCount, Int((100 / nMachines)), Int((100 / nDispCount))) & "%'>")
                    ' The heading reads "Dr. Name (Speciality)" in proper case. The closing
                    ' parenthesis is appended after encoding, and the same text is used for the
                    ' title tooltip.
                    sresult.AppendLine("<div title='Dr. " & System.Web.HttpUtility.HtmlEncode(StrConv(Doctor.DocName.Trim() & " (" + Doctor.Speciality.Trim(), VbStrConv.ProperCase)) + ")' class='DoctorHead'>Dr. " & System.Web.HttpUtility.HtmlEncode(StrConv(Doctor.DocName.Trim() & " (" + Doctor.Speciality.Trim(), VbStrConv.ProperCase)) + ")</div>")
                    sresult.AppendLine("    <div class='DocDiv' id='DocDiv" & nCurrentCount & "'>")

                    ' Per-doctor counters restart here; nRowNo is incremented before use, so the
                    ' first slot gets row number 2.
                    nSlots = 1
                    nRowNo = 1
                    bHasRights = False
                    ' bHasRights only records whether this code has at least one schedule row; it
                    ' drives the "No Schedule" placeholder below.
                    For Each row As DataRow In dtGeneral.Select("[DocCode]='" & Doctor.DoCode & "'")
                        bHasRights = True
                        dFromDate = CType(row("fromTime"), Date)

                        If Not IsDBNull(row("ScheduleTitle")) Then
                            sresult.AppendLine("<div class='SchTitleDiv'>" & System.Web.HttpUtility.HtmlEncode(Trim(CType(row("ScheduleTitle"), String))) & "</div>")
                        End If

                        ' Walks from fromTime to ToTime inclusive. Each step advances by one slot,
                        ' or by a whole block when a block starts at that slot.
                        While (dFromDate <= row("ToTime"))
                            Dim sSQLStr As String = ""

                            nRowNo = nRowNo + 1
                            sSQLStr = "[AB_DoctorCode]='" & Doctor.DoCode & "' and "
                            ' The slot time becomes an HHmm number, so 09:30 becomes 930. It is
                            ' compared inclusively with AB_AppNFrom and AB_AppNTo; a 900–1000
                            ' block matches the 09:00, 09:30 and 10:00 slots.
                            sSQLStr = sSQLStr & CDbl(Val(dFromDate.ToString("HHmm", CultureInfo.InvariantCulture))) & " >= [AB_AppNFrom] and "
                            sSQLStr = sSQLStr & CDbl(Val(dFromDate.ToString("HHmm", CultureInfo.InvariantCulture))) & " <= [AB_AppNTo] "
                            Dim drBlocks As DataRow() = dtApp.Select(sSQLStr)
                            ' When several blocks match, only the first returned row is used.
                            If drBlocks.Count > 0 Then
                                ' The covered slot count is the block's minutes divided by the
                                ' slot length, plus one. A 09:00–10:00 block with 30-minute slots
                                ' gives 3, a height of 27*3-14 = 67px, nRowNo advanced by 2, and a
                                ' jump from 09:00 to 10:30.
                                nSlotHeight = DateDiff(DateInterval.Minute, CType(drBlocks(0).Item("AB_AppFrom"), Date), CType(drBlocks(0).Item("AB_AppTo"), Date))
                                nSlots = (nSlotHeight / (row.Item("SlotDuation"))) + 1

                                sAppStyle = " data-date='" & row("datestring") & "'"
                                sAppStyle = sAppStyle & " data-doc='" & System.Web.HttpUtility.HtmlEncode(Convert.ToString(row("DocCode"))) & "'"
                                sAppStyle = sAppStyle & " data-slot='" & dFromDate.ToString("HH:mm", CultureInfo.InvariantCulture) & "'"
                                sAppStyle = sAppStyle & " data-Sch='" & row("ScheduleCode") & "'"
                                sAppStyle = sAppStyle & " data-mode='B'"
                                sAppStyle = sAppStyle & " data-app='" & drBlocks(0).Item("APBLK_NO") & "'"
                                ' The id joins the date, the HHmm time, the row number and the
                                ' column counter, which keeps ids distinct across columns and
                                ' times.
                                sAppStyle = sAppStyle & " id='divSlot" & dCurDate.ToString("yyyyMMdd", CultureInfo.InvariantCulture) & dFromDate.ToString("HHmm", CultureInfo.InvariantCulture) & nRowNo & nCurrentCount & "'"
                                sAppStyle = sAppStyle & " data-token='" & nRowNo & "'"
                                If nSlots > 1 Then
                                    sAppStyle = sAppStyle & " style='height:" & (nAppSH * nSlots) - 14 & "px;'"
                                End If

                                Dim CssClass As String = "appblock WCPer "
                                ' UnBlockEvent needs the Delete right, plus a block end time that,
                                ' moved onto the current date and extended by one slot length, is
                                ' not earlier than Date.Now.
                                If oUserRights.Delete Then

                                    Dim AppEndDateTime As DateTime
                                    If DateTime.TryParseExact(dCurDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) + " " + CType(drBlocks(0).Item("AB_AppTo"), Date).ToString("HH:mm:ss", CultureInfo.InvariantCulture), "dd/MM/yyyy HH:mm:ss", CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal, AppEndDateTime) Then
                                        AppEndDateTime = AppEndDateTime.AddMinutes(row.Item("SlotDuation"))
                                        If DateTime.Compare(AppEndDateTime, Date.Now) >= 0 Then
                                            CssClass = CssClass & " UnBlockEvent"
                                        End If
                                    End If


                                End If

                                sresult.AppendLine("<div " & sAppStyle & " class='" & CssClass & "'>" & "<span class='AppTime'>" & dFromDate.ToString("HH:mm", CultureInfo.InvariantCulture) & "</span> - " & System.Web.HttpUtility.HtmlEncode(Convert.ToString(drBlocks(0).Item("AB_BlockRemarks"))))
                                sresult.AppendLine("</div>")
                                If nSlots > 1 Then
                                    nRowNo = nRowNo + nSlots - 1
                                End If
                                sAppStyle = ""
                            End If

                            ' A zero step would leave dFromDate unchanged and the While would
                            ' never end. Resetting to 1 afterwards makes the next step default to
                            ' a single slot.
                            If nSlots = 0 Then nSlots = 1
                            ' Only slots that fall in a block produce markup in this loop; other
                            ' slots just advance the time.
                            dFromDate = dFromDate.AddMinutes(row.Item("SlotDuation") * nSlots)
                            nSlots = 1
                        End While
                        ' A fixed-height spacer follows each schedule, separating consecutive
                        ' schedules of the same doctor.
                        sresult.AppendLine("<div class='WCPer' style='height:50px;float:left;'>&nbsp;</div>")
                    Next
                    If Not bHasRights Then
                        sresult.AppendLine("    <div class='DocDiv' style='text-align: center;background-color: rgba(235, 235, 235, 0.62); width:100%' id='Doc01Div'>")
                        sresult.AppendLine("No Schedule")
                        sresult.AppendLine("    </div>")
                    End If
                    bHasRights = False
                    sresult.AppendLine("    </div>")
                    sresult.AppendLine("</div>")
                End If

            Next
            ' Unlike the page method, the summary and the paging inputs are written once, after
            ' all columns.
            sresult.AppendLine(FillAppSummary(dtAppointments, dCurDate, dCurDate, sMachines))
            sresult.AppendLine("<input type='hidden' id='txtCurPage' value='" & nCurrentPage & "'/>")
            sresult.AppendLine("<input type='hidden' id='txtPageCount' value='" & Math.Ceiling(nMachines / nDispCount) - 1 & "'/>")
            sresult.AppendLine("<input type='hidden' id='txtCurDate' value='" & dCurDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "'/>")
            sresult.AppendLine("</div>")
            ' The markup goes straight into the response stream rather than being returned, so any
            ' caller output around it appears in the same stream.
            Response.Write(sresult.ToString)
        Catch ex As Exception
            objGen.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            Response.Write("Failed to Display Machine Schedules.")
        End Try
    End Sub

    ''' <summary>
    ''' Builds a hidden summary panel with six appointment counts, each taken by a DataTable.Select
    ''' filter. A count of zero is plain text; a larger count gets an onclick that calls
    ''' AppointmentDetails with a category code and the date range in dd/MM/yyyy. The categories
    ''' overlap: Total includes Substitutes, and New Patients and Confirmed are subsets of the
    ''' non-cancelled rows.
    ''' </summary>
    Private Function FillAppSummary(_dtApp As DataTable, dFromdate As Date, dToDate As Date, sDoctors As String) As String
        Dim nCount As Integer = 0
        Dim result As New Text.StringBuilder
        Dim sHref As String
        result.AppendLine("<div style='display:none' id='divAppSummary'>")
        result.AppendLine("   <h1 class='AppStatus'>Appointment Summary</h1>")
        ' Appointments
        nCount = _dtApp.Select("[ApBk_AppStandBy]='N' and [ApBk_AppCancel]='N'").Count
        ' The inner doubled quotes produce a literal double-quoted onclick attribute, with the
        ' JavaScript arguments in single quotes.
        sHref = "style='cursor:pointer;' onclick=""AppointmentDetails('APP','" & dFromdate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','" & dToDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "');"""
        result.AppendLine("   <h1 class='Label'>Appointments</h1>")
        result.AppendLine("   <h1 class='Values' " & IIf(nCount > 0, sHref, "") & " >" & nCount & "</h1>")
        ' Substitutes
        nCount = _dtApp.Select("[ApBk_AppStandBy]='Y' and [ApBk_AppCancel]='N'").Count
        sHref = "style='cursor:pointer;' onclick=""AppointmentDetails('SUB','" & dFromdate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','" & dToDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "');"""
        result.AppendLine("   <h1 class='Label'>Substitutes</h1>")
        result.AppendLine("   <h1 class='Values' " & IIf(nCount > 0, sHref, "") & " >" & nCount & "</h1>")
        ' Total
        nCount = _dtApp.Select("[ApBk_AppCancel]='N'").Count
        sHref = "style='cursor:pointer;' onclick=""AppointmentDetails('TOT','" & dFromdate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','" & dToDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "');"""
        result.AppendLine("   <h1 class='Label LGBgC'>Total</h1>")
        result.AppendLine("   <h1 class='Values' " & IIf(nCount > 0, sHref, "") & " >" & nCount & "</h1>")
        ' New Patients
        nCount = _dtApp.Select("[ApBk_PtNo] is null and [ApBk_AppCancel]='N'").Count
        sHref = "style='cursor:pointer;' onclick=""AppointmentDetails('NEW','" & dFromdate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','" & dToDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "');"""
        result.AppendLine("   <h1 class='Label'>New Patients</h1>")
        result.AppendLine("   <h1 class='Values' " & IIf(nCount > 0, sHref, "") & " >" & nCount & "</h1>")
        ' Confirmed
        nCount = _dtApp.Select("[ApBk_AppConfirm]='Y' and [ApBk_AppCancel]='N'").Count
        sHref = "style='cursor:pointer;' onclick=""AppointmentDetails('CON','" & dFromdate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','" & dToDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "');"""
        result.AppendLine("   <h1 class='Label'>Confirmed</h1>")
        result.AppendLine("   <h1 class='Values' " & IIf(nCount > 0, sHref, "") & " >" & nCount & "</h1>")
        ' Cancelled
        nCount = _dtApp.Select("[ApBk_AppCancel]='Y'").Count
        sHref = "style='cursor:pointer;' onclick=""AppointmentDetails('CAN','" & dFromdate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','" & dToDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "');"""
        result.AppendLine("   <h1 class='Label'>Cancelled</h1>")
        result.AppendLine("   <h1 class='Values' " & IIf(nCount > 0, sHref, "") & " >" & nCount & "</h1>")

        ' The comma-separated code list is HTML-encoded into a hidden input, so client script can
        ' reuse the current selection.
        result.AppendLine(" <input type='hidden' id='txtSelectedDoctors' value='" & System.Web.HttpUtility.HtmlEncode(sDoctors) & "'>")
        result.AppendLine("</div>")
        ' Assigning to the function name sets the return value; the method has no other exit.
        FillAppSummary = result.ToString
    End Function


End Class
