Namespace Cylaza.Mediware.CAS.Domain

    ''' <summary>
    ''' Lists the doctors that match a Criteria, whose text is appended after WHERE as given, so an
    ''' empty Criteria leaves a bare WHERE. Each row's three columns become one DoctorDto.
    ''' </summary>
    Public Class DoctorBLL

        Public Function Retrieve(ByVal oCriteria As Core.Criteria) As List(Of Core.DoctorDto)
            Dim lstDoctors As New List(Of Core.DoctorDto)
            For Each row As DataRow In Db.Fill("SELECT DoCode, DocName, Speciality FROM Doctor WHERE " & oCriteria.ToString()).Rows
                lstDoctors.Add(New Core.DoctorDto With {.DoCode = CStr(row("DoCode")), .DocName = CStr(row("DocName")), .Speciality = CStr(row("Speciality"))})
            Next
            Return lstDoctors
        End Function
    End Class
End Namespace
