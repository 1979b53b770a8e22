Imports DevExpress.Xpo
Imports vellaLix.Data

Public Class Options_CertificatesPresenter
    Private _view As IOptions_Certificates
    Private _uOW As UnitOfWork

    ''' <summary>
    ''' Reads the stored claiming access method and Medicare license into the view while the
    ''' presenter is being built, so the view must already accept those property sets during
    ''' construction.
    ''' </summary>
    Public Sub New(view As IOptions_Certificates)
        _view = view
        _uOW = New UnitOfWork(XpoDefault.DataLayer)
        GetClaimingComAccessMethod()
        GetMedicareLicense()
    End Sub

    Private Sub GetClaimingComAccessMethod()
        _view.ClaimingComAccessMethod = vellaLix.Data.Utils.GetClaimingComAccessMethod
    End Sub

    ''' <summary>
    ''' Passes the value straight to the shared data utilities with no checking, and the view is not
    ''' reloaded afterwards.
    ''' </summary>
    Public Sub SetClaimingComAccessMethod(claimingComAccessMethod As String)
        vellaLix.Data.Utils.SetClaimingComAccessMethod(claimingComAccessMethod)
    End Sub

    Private Sub GetMedicareLicense()
        _view.MedicareLicenseText = vellaLix.Data.Utils.GetMedicareLicense
    End Sub

    Public Sub SetMedicareLicense(claimingComClientID As String)
        vellaLix.Data.Utils.SetMedicareLicense(claimingComClientID)
    End Sub

    Public Sub UpdateAuthGroupData(medicareLicense As MPClaiming.ClaimingComAu.MedicareLicense)
        ' Each license gets its own unit of work and its own commit, so a failure partway through
        ' leaves the groups already processed saved.
        For Each authGroupLicense As MPClaiming.ClaimingComAu.AuthGroupLicense In medicareLicense.authGroupLicenses
            Dim uow As New UnitOfWork(XpoDefault.DataLayer)
            Dim objAuthGroup As MedicareAuthGroup = uow.FindObject(Of MedicareAuthGroup)(MedicareAuthGroup.Fields.AuthGroupId = authGroupLicense.id)
            ' An unknown id creates a full record. A known id only has its active flag updated, so
            ' the stored name and minor id are kept.
            If IsNothing(objAuthGroup) Then
                Dim newAuthGroup As New MedicareAuthGroup(uow)

                newAuthGroup.AuthGroupId = authGroupLicense.id
                newAuthGroup.AuthGroupName = authGroupLicense.name
                newAuthGroup.AuthGroupActive = authGroupLicense.active
                newAuthGroup.MinorId = authGroupLicense.minorID
            Else
                objAuthGroup.AuthGroupActive = authGroupLicense.active
            End If

            uow.CommitChanges()
        Next


    End Sub

End Class
