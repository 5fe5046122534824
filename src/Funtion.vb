''' <summary>
''' Values shared by the dialogs and the invoice functions: the connection strings, the signer's tax
''' code, the global FTP settings and the serial of the certificate chosen in Evat_TokenSelect.
''' </summary>
Module Funtion
    Public strCn_EVAT As String = ""
    Public strCn_PVAT As String = ""
    Public Evat_TaxNumber As String = ""
    Public Evat_UploadAddress As String = ""
    Public Evat_UserUpload As String = ""
    Public Evat_PassUpload As String = ""
    Public Evat_IsSigned As Boolean = False
    Public Evat_MerchantName As String = ""
    Public selectedTokenSerialNumber As String = ""
End Module

Public Enum ServiceType As Short
    Raw
    Convert
    Cancel
    Inactive
End Enum
