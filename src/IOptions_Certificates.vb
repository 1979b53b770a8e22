''' <summary>
''' Exchanges certificate settings, all as strings: thumbprints for four services, a certificate
''' file name, location and password, plus claiming access method and license text.
''' </summary>
Public Interface IOptions_Certificates
    Property HIServiceCertificateThumbprint() As String
    Property MedicareOnlineCertificateFileName() As String
    Property MedicareOnlineCertificateLocation() As String
    Property MedicareOnlineCertificatePassword() As String
    Property PCEHRServiceCertificateThumbprint() As String
    Property ReferralNetCertificateThumbprint() As String
    Property MedicalObjectsCertificateThumbprint() As String
    Property ClaimingComAccessMethod() As String
    Property MedicareLicenseText() As String

End Interface
