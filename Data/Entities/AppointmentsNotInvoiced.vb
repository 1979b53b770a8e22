Namespace vellaLix.Data

    ''' <summary>A row of sp_AppointmentsNotInvoicedAll/ByUser/ByClient, read by position in this member order.</summary>
    <NonPersistent>
    Public Class AppointmentsNotInvoiced
        Inherits XPLiteObject

        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub

        ''' <summary>
        ''' The key only identifies the row object inside the session; because the class is
        ''' NonPersistent, XPO creates no table for it.
        ''' </summary>
        <Key> Public Property AppointmentGUID As Guid
        Public Property ClientGUID As Guid
        Public Property ClientFirstLastName As String
        Public Property AppointmentDate As Date
        Public Property AppointmentStartTime As Date
        ''' <summary>
        ''' As the last member, this property takes the last column of the procedure's result.
        ''' </summary>
        Public Property PractitionerID As Integer
    End Class

End Namespace
