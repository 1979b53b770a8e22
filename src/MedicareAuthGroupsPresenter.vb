Imports DevExpress.Xpo
Imports vellaLix.Data

''' <summary>
''' Compares the auth group report with local MedicareAuthGroup records and flags each provider OK,
''' Mismatch, Missing or Duplicate. FixErrors pushes Missing and Mismatch providers back.
''' </summary>
Public Class MedicareAuthGroupsPresenter

    Private _view As IMedicareAuthGroups
    Private _xMAG As XPCollection(Of MedicareAuthGroup)
    Private _agrd As MPClaiming.Reports.AuthGroupReportData

    Public Sub New(mag As IMedicareAuthGroups)
        _view = mag
    End Sub

    Function GetData() As MPClaiming.Reports.AuthGroupReportData
        _agrd = MPClaiming.Main.AuthGroupReport()
        Return _agrd
    End Function

    ''' <summary>
    ''' GetData must run first, because ProcessDifferences reads _agrd.status and fails when _agrd
    ''' is Nothing. MarkDuplicates runs last, so Duplicate overwrites any earlier status.
    ''' </summary>
    Function GetProviderData() As XPCollection(Of MedicareAuthGroup)
        ' Each call loads fresh objects in a new unit of work.
        _xMAG = New XPCollection(Of MedicareAuthGroup)(New UnitOfWork)
        ProcessDifferences()
        MarkDuplicates()
        Return _xMAG
    End Function

    Private Sub ProcessDifferences()
        'remove items from response if not in our list
        If _agrd.status <> "FORBIDDEN" Then 'prevent errors when dealing with forbidden responses to report
            If Not _agrd.items Is Nothing Then
                'for item in (report) response.items
                For i = _agrd.items.Count - 1 To 0 Step -1
                    Dim blnFound As Boolean = False
                    'for Minor in our list
                    For Each xMAuth In _xMAG
                        ' A group without MinorId never matches a report item.
                        If Not IsNothing(xMAuth.MinorId) Then
                            If xMAuth.MinorId.Equals(_agrd.items(i).minorID) Then
                                blnFound = True
                            End If
                        End If
                    Next
                    'if not blnfound
                    If Not blnFound Then
                        _agrd.items.RemoveAt(i)
                    End If
                Next

                ' Only providers in groups whose MinorId matches a report item get a status.
                For Each au In _xMAG
                    'for each Minor in our list
                    For Each it In _agrd.items
                        'if response Minor = library Minor then
                        If Not IsNothing(au.MinorId) Then
                            If au.MinorId.Equals(it.minorID) Then

                                'for provider in db.providers
                                For Each pd In au.Providers
                                    ' Each provider is compared with the first report provider
                                    ' having the same number. Equal Active gives OK, a different
                                    ' Active gives Mismatch, and no matching number gives Missing.
                                    Dim blnFound As Boolean = False
                                    'for provider in (report) response.items.item
                                    For Each p In it.providers
                                        'if provider.providernumbber = response.items.item.provider.providernumber and onlinecat matches then
                                        If pd.ProviderNumber.Equals(p.providerNumber) Then
                                            'flag
                                            If pd.Active.Equals(p.active) Then
                                                pd.ErrorStatus = "OK"
                                            Else
                                                pd.ErrorStatus = "Mismatch"
                                            End If
                                            blnFound = True
                                            Exit For
                                        End If
                                    Next
                                    If Not blnFound Then
                                        pd.ErrorStatus = "Missing"
                                    End If
                                Next
                            End If
                        End If
                    Next
                Next
            End If
        End If
    End Sub
    ''' <summary>
    ''' Two providers in the same group with the same provider number and user ID are both marked
    ''' Duplicate. The GUID check stops a provider from matching itself. A duplicate is then neither
    ''' Missing nor Mismatch, so FixErrors skips it.
    ''' </summary>
    Private Sub MarkDuplicates()
        For Each ag In _xMAG
            For Each pd In ag.Providers
                For Each pde In ag.Providers
                    If pd.ProviderDetailsGUID <> pde.ProviderDetailsGUID Then
                        If pd.ProviderNumber.Equals(pde.ProviderNumber) Then
                            'Check UserIDs
                            If pd.User.UserID.Equals(pde.User.UserID) Then
                                pd.ErrorStatus = "Duplicate"
                                pde.ErrorStatus = "Duplicate"
                            End If
                        End If
                    End If
                Next
            Next
        Next
    End Sub

    ''' <summary>
    ''' Statuses are read from the view's MPAuthgroupList, not _xMAG. Each ProviderAdd or
    ''' ProviderUpdate result becomes one line of the returned message.
    ''' </summary>
    Public Function FixErrors() As String
        Dim strMessage As String = ""
        'fix things if we can, eg Missing then attempt to add from our list
        If Not _view.MPAuthgroupList Is Nothing Then
            For Each ag In _view.MPAuthgroupList 'for each group in our list
                For Each pr In ag.Providers 'for each provider in this group
                    'If Status = Missing
                    If pr.ErrorStatus = "Missing" Then
                        'Call ProviderAdd
                        strMessage = strMessage & MPClaiming.Main.ProviderAdd(pr) & vbCrLf
                        'If Status = Mismatch
                    ElseIf pr.ErrorStatus = "Mismatch" Then
                        'Call ProviderUpdate
                        strMessage = strMessage & MPClaiming.Main.ProviderUpdate(pr) & vbCrLf
                    End If
                Next
            Next
        End If
        'Reload AuthGroup data
        _view.ClaimingAuthgroupList = Nothing
        ' Both view lists are left as Nothing. The refreshed data stays in _agrd and _xMAG for the
        ' caller to fetch.
        _view.MPAuthgroupList = Nothing
        'getdata && getproviderdetdata
        GetData()
        GetProviderData()

        ' The license message appears only when no provider call ran and the refreshed report came
        ' back FORBIDDEN.
        If strMessage.Trim = "" AndAlso Not _agrd Is Nothing Then
            If _agrd.status = "FORBIDDEN" Then
                strMessage = "License Mismatch. Please check that the installed license has the correct AuthGroupID and Minor ID."
            End If
        End If

        Return strMessage
    End Function
End Class
