Imports System.IO
Imports System.Security.Cryptography.X509Certificates
Imports System.Runtime.InteropServices
Imports CERTENROLLLib

''' <summary>
''' Formats certificates as log text and creates self-signed machine certificates through the
''' CertEnroll COM interfaces. PrintCertInfo uses NullToString so missing subject, issuer or
''' thumbprint values print as empty text. CreateSelfSignedCertificate creates a machine-context
''' private key and resolves the requested hash algorithm. It builds a request with identical
''' subject and issuer and a Server Authentication usage extension. It then installs the request's
''' own output as the response, exports it as a PFX with an empty password, and reloads that PFX
''' into an X509Certificate2.
''' </summary>
Public Module modX509Cert

    Function PrintCertInfo(ByVal cert As X509Certificate2) As String
        Dim sResult As String = ""

        If cert Is Nothing Then
            sResult = "EMPTY CERTIFICATE "
        Else
            sResult = "Subject: '" & NullToString(cert.Subject, "") & "'" & " Issuer: '" & NullToString(cert.Issuer, "") & "'" & " Thumb: " & NullToString(cert.Thumbprint, "")
        End If

        Return sResult
    End Function

    ''' <summary>
    ''' Returns sDefault for Nothing or DBNull. If CStr throws, vResult still holds sDefault from
    ''' its initialisation.
    ''' </summary>
    Private Function NullToString(ByVal vArg As Object, Optional ByVal sDefault As String = "") As String
        Dim vResult As String = sDefault

        If vArg Is DBNull.Value Then
            vResult = sDefault
        ElseIf vArg Is Nothing Then
            vResult = sDefault
        Else
            Try
                vResult = CStr(vArg)
            Catch ex As Exception

            End Try
        End If

        Return vResult
    End Function

    Function CreateSelfSignedCertificate(ByVal subjectName As String, ByVal sHASHVersion As String, ByVal iNumBits As Integer) As X509Certificate2

        Dim DistinguishedName As CX500DistinguishedName = New CX500DistinguishedName()
        ' subjectName is inserted as-is after the "CN=" prefix.
        DistinguishedName.Encode("CN=" + subjectName, X500NameFlags.XCN_CERT_NAME_STR_NONE)

        Dim privateKey As IX509PrivateKey = CType(Activator.CreateInstance(Type.GetTypeFromProgID("X509Enrollment.CX509PrivateKey")), IX509PrivateKey)
        privateKey.ProviderName = "Microsoft Strong Cryptographic Provider"
        ' A machine-context key matches the ContextMachine request below. Both must agree for
        ' InitializeFromPrivateKey to use this key.
        privateKey.MachineContext = True
        ' iNumBits is passed unchecked. The provider decides which lengths it accepts when Create
        ' runs.
        privateKey.Length = iNumBits
        privateKey.KeySpec = X509KeySpec.XCN_AT_KEYEXCHANGE
        privateKey.KeyUsage = X509PrivateKeyUsageFlags.XCN_NCRYPT_ALLOW_DECRYPT_FLAG Or X509PrivateKeyUsageFlags.XCN_NCRYPT_ALLOW_KEY_AGREEMENT_FLAG
        ' Export must be allowed because CreatePFX later writes the private key into the PFX.
        privateKey.ExportPolicy = X509PrivateKeyExportFlags.XCN_NCRYPT_ALLOW_EXPORT_FLAG
        privateKey.Create()

        Dim hashobj As CObjectId = New CObjectId()
        ' sHASHVersion is an algorithm name resolved to its hash OID. A name the system does not
        ' know makes this call fail.
        hashobj.InitializeFromAlgorithmName(ObjectIdGroupId.XCN_CRYPT_HASH_ALG_OID_GROUP_ID, ObjectIdPublicKeyFlags.XCN_CRYPT_OID_INFO_PUBKEY_ANY, AlgorithmFlags.AlgorithmFlagsNone, sHASHVersion)

        Dim ServerAuthOid As CObjectId = New CObjectId()
        ServerAuthOid.InitializeFromValue("1.3.6.1.5.5.7.3.1") ' Server Authentication

        Dim EKU As CObjectIds = New CObjectIds()
        EKU.Add(ServerAuthOid)

        Dim EKUExt As CX509ExtensionEnhancedKeyUsage = New CX509ExtensionEnhancedKeyUsage()
        EKUExt.InitializeEncode(EKU)

        Dim CertReq As CX509CertificateRequestCertificate = New CX509CertificateRequestCertificate()
        ' The empty string means no certificate template is used.
        CertReq.InitializeFromPrivateKey(X509CertificateEnrollmentContext.ContextMachine, privateKey, "")
        CertReq.Subject = DistinguishedName
        CertReq.Issuer = DistinguishedName ' the issuer and the subject are the same
        CertReq.NotBefore = DateTime.Now
        CertReq.NotAfter = DateTime.Now.AddYears(100) ' 100 years life
        CertReq.X509Extensions.Add(CType(EKUExt, CX509Extension)) ' add the EKU
        CertReq.HashAlgorithm = hashobj ' Specify the hashing algorithm
        CertReq.Encode() ' encode the certificate

        Dim Enroll As IX509Enrollment2 = New CX509Enrollment()
        Enroll.InitializeFromRequest(CertReq)
        Enroll.CertificateFriendlyName = subjectName ' Optional: add a friendly name

        Dim csr As String = Enroll.CreateRequest(EncodingType.XCN_CRYPT_STRING_BASE64) ' Output the request
        ' The request is self-signed, so its own encoded output serves as the response.
        ' AllowUntrustedCertificate lets it install even though no trusted root issued it.
        Enroll.InstallResponse(InstallResponseRestrictionFlags.AllowUntrustedCertificate, csr, EncodingType.XCN_CRYPT_STRING_BASE64, "") ' Install the certificate

        ' The PFX is protected with an empty password, and the same empty password is used to load
        ' it on the next line.
        Dim sPfx As String = Enroll.CreatePFX("", PFXExportOptions.PFXExportChainWithRoot, EncodingType.XCN_CRYPT_STRING_BASE64)
        ' Exportable lets callers export the returned certificate's private key again.
        Return New X509Certificate2(Convert.FromBase64String(sPfx), "", X509KeyStorageFlags.Exportable)

    End Function

End Module
