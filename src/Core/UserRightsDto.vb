Namespace Cylaza.Mediware.CAS.Core

    ''' <summary>
    ''' Holds one Boolean flag named Delete, which is false until it is set.
    ''' </summary>
    Public Class UserRightsDto
        Public Property Delete As Boolean
    End Class
End Namespace
