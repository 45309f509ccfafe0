Namespace Cylaza.Mediware.CAS.Domain

    ''' <summary>
    ''' Reads machines, their schedules and slot bookings through Db.Fill, and always passes values
    ''' as parameters. GetMachines filters by type and returns every machine of that type, sorted by
    ''' name, when the code is empty. GetScheduleForMachine splits a comma-separated code list into
    ''' an array for ANY and covers whole days up to the midnight after the last day.
    ''' checkWhetherBooked and GetPersonName run the same exact-time booking query. GetPersonName
    ''' reads the first row, so it expects checkWhetherBooked to have returned True.
    ''' </summary>
    Public Class CssdBLL

        Public Function GetMachines(ByVal sMachineType As String, ByVal sMachineCode As String) As DataTable
            Return Db.Fill("SELECT MachineCode, MachineName FROM Machine WHERE MachineType = @p0 AND (@p1 = '' OR MachineCode = @p1) ORDER BY MachineName", sMachineType, sMachineCode)
        End Function

        ' One row a schedule of the listed machines (comma-separated codes) between the two days, for the hospital.
        Public Function GetScheduleForMachine(ByVal sMachines As String, ByVal dFromDate As Date, ByVal dToDate As Date, ByVal sHoCode As String) As DataTable
            Return Db.Fill("SELECT s.*, m.MachineName FROM MachineSchedule s JOIN Machine m USING (MachineCode) WHERE s.MachineCode = ANY(@p0) AND s.HoCode = @p1 AND s.FromTime >= @p2 AND s.FromTime < @p3 ORDER BY m.MachineName, s.FromTime",
                           Split(sMachines, ","), sHoCode, dFromDate.Date, dToDate.Date.AddDays(1))
        End Function

        Public Function checkWhetherBooked(ByVal sMachineCode As String, ByVal dSlotTime As Date) As Boolean
            Return GetBooking(sMachineCode, dSlotTime).Rows.Count > 0
        End Function

        Public Function GetPersonName(ByVal sMachineCode As String, ByVal dSlotTime As Date) As String
            Return CStr(GetBooking(sMachineCode, dSlotTime).Rows(0)("PersonName"))
        End Function

        Private Function GetBooking(ByVal sMachineCode As String, ByVal dSlotTime As Date) As DataTable
            Return Db.Fill("SELECT PersonName FROM MachineBooking WHERE MachineCode = @p0 AND SlotTime = @p1", sMachineCode, dSlotTime)
        End Function
    End Class
End Namespace
