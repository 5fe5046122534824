''' <summary>
''' Plain result holder: each field starts out False, empty or ErrType.NONE until a caller fills it
''' in, and ErrType numbers the failure kinds 0 to 3.
''' </summary>
Public Class MySignInfo
    Public isValidSign As Boolean = False
    Public data As String = ""
    Public signCompanyName As String = ""
    Public signTaxNumber As String = ""
    Public message As String = ""
    Public signErr As ErrType = ErrType.NONE
    Enum ErrType
        NONE = 0
        NOSIGN = 1
        INVALIDCONTENT = 2
        INVALIDSIGN = 3
    End Enum
End Class
