Namespace Cylaza.Mediware.CAS.Domain

    ''' <summary>
    ''' Declares no members, so callers get only what Object provides.
    ''' </summary>
    Public Class UserProfileBLL
    End Class
End Namespace
