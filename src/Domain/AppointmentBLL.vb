Namespace Cylaza.Mediware.CAS.Domain

    ''' <summary>
    ''' Reads one hospital's appointments for a comma-separated doctor list over whole days, from
    ''' the first day's midnight up to, but not including, the midnight after the last day.
    ''' </summary>
    Public Class AppointmentBLL

        Public Function GetAppointmentAsDt(ByVal sDoctors As String, ByVal dFromDate As Date, ByVal dToDate As Date, ByVal sHoCode As String) As DataTable
            Return Db.Fill("SELECT * FROM Appointment WHERE ApBk_DocCode = ANY(@p0) AND ApBk_HoCode = @p1 AND ApBk_AppDate >= @p2 AND ApBk_AppDate < @p3",
                           Split(sDoctors, ","), sHoCode, dFromDate.Date, dToDate.Date.AddDays(1))
        End Function
    End Class
End Namespace
