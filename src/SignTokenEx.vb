Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography.Xml

''' <summary>
''' The signer's certificate: chosen from the current user's store (those holding a private key),
''' checked against a tax code ("MST:code" in the subject) and used for XML-DSig signatures.
''' </summary>
Public Class SignTokenEx
    Private _certificate As X509Certificate2 = Nothing

    Private Shared Function StoreCertificates() As X509Certificate2Collection
        Dim store As New X509Store(StoreName.My, StoreLocation.CurrentUser)
        store.Open(OpenFlags.ReadOnly)
        Dim certificates As New X509Certificate2Collection
        For Each x As X509Certificate2 In store.Certificates
            If x.HasPrivateKey Then certificates.Add(x)
        Next
        store.Close()
        Return certificates
    End Function

    ''' <summary>
    ''' The tax code of a subject, read as Evat_TokenSelect reads it: "UID=MST:0101234567" gives
    ''' "0101234567"; "" when there is none.
    ''' </summary>
    Private Shared Function TaxCodeOf(subject As String) As String
        Dim taxCode As String = ""
        For Each s As String In subject.Split(",")
            If s.Contains("=MST:") Then taxCode = s.Trim().Split(":")(1).Trim()
        Next
        Return taxCode
    End Function

    Public Function LoadToken() As DataTable
        Dim tokenTable As New DataTable
        For Each column In {"SubjectToken", "NotAfterDateToken", "NotBeforeDateToken", "SerialNumber", "SubjectName", "TokenFile", "TokenRawData"}
            tokenTable.Columns.Add(column, GetType(String))
        Next
        For Each x As X509Certificate2 In StoreCertificates()
            tokenTable.Rows.Add(x.Subject, x.NotAfter.ToString("dd/MM/yyyy HH:mm:ss"), x.NotBefore.ToString("dd/MM/yyyy HH:mm:ss"), x.SerialNumber, x.SubjectName, "", "")
        Next
        Return tokenTable
    End Function

    ''' <summary>
    ''' The certificates whose subject carries taxCode; Nothing when there is none.
    ''' </summary>
    Public Function GetAllTokenOfMerchant(taxCode As String) As X509Certificate2Collection
        Dim certificates As New X509Certificate2Collection
        For Each x As X509Certificate2 In StoreCertificates()
            If TaxCodeOf(x.Subject) = taxCode.Trim() Then certificates.Add(x)
        Next
        If certificates.Count = 0 Then Return Nothing
        Return certificates
    End Function

    ''' <summary>
    ''' Shows Evat_TokenSelect for taxNumber and keeps the certificate chosen there; False when
    ''' none is chosen or taxNumber has no certificate. Outside the sample's system-test window
    ''' (isSystemTest False) a certificate outside its validity dates is refused.
    ''' </summary>
    Public Function SelectTokenForMerchant(taxNumber As String, merchantID As String, isSystemTest As Boolean, tokenPin As String) As Boolean
        _certificate = Nothing
        Funtion.selectedTokenSerialNumber = ""
        ' With no certificate of taxNumber the dialog would end the program, so none is shown.
        Dim certificates As X509Certificate2Collection = GetAllTokenOfMerchant(taxNumber)
        If certificates Is Nothing Then Return False
        Using dialog As New Evat_TokenSelect
            dialog._CustomerTaxCode = taxNumber
            dialog.ShowDialog()
        End Using
        For Each x As X509Certificate2 In certificates
            If x.SerialNumber = Funtion.selectedTokenSerialNumber Then
                If Not isSystemTest AndAlso (Now < x.NotBefore OrElse Now > x.NotAfter) Then Return False
                _certificate = x
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' True when a certificate is kept, holds its private key and belongs to taxCode.
    ''' </summary>
    Public Function CheckSignDigital(taxCode As String) As Boolean
        Return _certificate IsNot Nothing AndAlso _certificate.HasPrivateKey AndAlso TaxCodeOf(_certificate.Subject) = retString(taxCode).Trim()
    End Function

    ''' <summary>
    ''' Appends an enveloped signature of the whole document to its root, with the certificate in
    ''' KeyInfo. The Signature element carries Id=signID unless signID is blank.
    ''' </summary>
    Public Sub SignXmlFile(doc As Xml.XmlDocument, signID As String, isBuyer As Boolean, signNode As Xml.XmlNode)
        Dim signer As New SignedXml(doc)
        signer.SigningKey = _certificate.PrivateKey
        Dim reference As New Reference("")
        reference.AddTransform(New XmlDsigEnvelopedSignatureTransform())
        signer.AddReference(reference)
        signer.KeyInfo = New KeyInfo()
        signer.KeyInfo.AddClause(New KeyInfoX509Data(_certificate))
        If Not String.IsNullOrWhiteSpace(signID) Then signer.Signature.Id = signID
        signer.ComputeSignature()
        doc.DocumentElement.AppendChild(doc.ImportNode(signer.GetXml(), True))
    End Sub

    Public Function GetSerialNumber() As String
        If _certificate Is Nothing Then Return ""
        Return _certificate.SerialNumber
    End Function
End Class
