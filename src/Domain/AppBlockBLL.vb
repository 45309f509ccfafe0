Namespace Cylaza.Mediware.CAS.Domain

    ''' <summary>
    ''' Reads one hospital's appointment blocks for a comma-separated doctor list. A block is kept
    ''' when its start falls on or after the first day's midnight and before the midnight after the
    ''' last day, so blocks on the last day are included.
    ''' </summary>
    Public Class AppBlockBLL

        ' AB_AppNFrom and AB_AppNTo are the block's times as HHmm numbers.
        Public Function GetAppSlotBlockingForDoctor(ByVal sHoCode As String, ByVal sDoctors As String, ByVal dFromDate As Date, ByVal dToDate As Date) As DataTable
            Return Db.Fill("SELECT *, to_char(AB_AppFrom, 'HH24MI')::int AS AB_AppNFrom, to_char(AB_AppTo, 'HH24MI')::int AS AB_AppNTo FROM AppBlock WHERE AB_HoCode = @p0 AND AB_DoctorCode = ANY(@p1) AND AB_AppFrom >= @p2 AND AB_AppFrom < @p3",
                           sHoCode, Split(sDoctors, ","), dFromDate.Date, dToDate.Date.AddDays(1))
        End Function
    End Class
End Namespace
