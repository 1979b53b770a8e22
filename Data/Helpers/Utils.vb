Imports MPLicense

Namespace vellaLix.Data

    ''' <summary>Practice options kept in the database (MPLicense.Config's options), read back as they were set.</summary>
    Public Class Utils

        ''' <summary>
        ''' Boolean options go through GetBoolean and SetBoolean, so an option that was never set
        ''' reads False.
        ''' </summary>
        Public Shared Function GetAllowInvoicePriceEditing() As Boolean
            Return GetBoolean("AllowInvoicePriceEditing")
        End Function

        ''' <summary>
        ''' Setters write straight through Config.setDBOptionValue; Utils keeps no copy, so every
        ''' getter asks Config again.
        ''' </summary>
        Public Shared Sub SetAllowInvoicePriceEditing(value As Boolean)
            SetBoolean("AllowInvoicePriceEditing", value)
        End Sub

        ''' <summary>
        ''' Text options return String.Empty when the option has not been set.
        ''' </summary>
        Public Shared Function GetClaimingComAccessMethod() As String
            Return Config.getDBOptionValue("ClaimingComAccessMethod", String.Empty)
        End Function

        Public Shared Sub SetClaimingComAccessMethod(value As String)
            Config.setDBOptionValue("ClaimingComAccessMethod", value)
        End Sub

        Public Shared Function GetConfirmInvoicePrintedOK() As Boolean
            Return GetBoolean("ConfirmInvoicePrintedOK")
        End Function

        Public Shared Sub SetConfirmInvoicePrintedOK(value As Boolean)
            SetBoolean("ConfirmInvoicePrintedOK", value)
        End Sub

        ''' <summary>The same option that MPLicense.Config.GetInvoiceNumberingPerLocation reads.</summary>
        Public Shared Function GetInvoiceNumberingPerLocation() As Boolean
            Return Config.GetInvoiceNumberingPerLocation()
        End Function

        Public Shared Sub SetInvoiceNumberingPerLocation(value As Boolean)
            SetBoolean("InvoiceNumberingPerLocation", value)
        End Sub

        Public Shared Function GetMYOBDepositAccNo() As String
            Return Config.getDBOptionValue("MYOBDepositAccNo", String.Empty)
        End Function

        ''' <summary>
        ''' Account numbers and keys are stored as the given text; no format is checked before
        ''' saving.
        ''' </summary>
        Public Shared Sub SetMYOBDepositAccNo(value As String)
            Config.setDBOptionValue("MYOBDepositAccNo", value)
        End Sub

        Public Shared Function GetMedicareLicense() As String
            Return Config.getDBOptionValue("MedicareLicense", String.Empty)
        End Function

        Public Shared Sub SetMedicareLicense(value As String)
            Config.setDBOptionValue("MedicareLicense", value)
        End Sub

        Public Shared Function GetMultipleClientsPerInvoice() As Boolean
            Return GetBoolean("MultipleClientsPerInvoice")
        End Function

        Public Shared Sub SetMultipleClientsPerInvoice(value As Boolean)
            SetBoolean("MultipleClientsPerInvoice", value)
        End Sub

        Public Shared Function GetXeroAPIKey() As String
            Return Config.getDBOptionValue("XeroAPIKey", String.Empty)
        End Function

        Public Shared Sub SetXeroAPIKey(value As String)
            Config.setDBOptionValue("XeroAPIKey", value)
        End Sub

        Public Shared Function GetXeroDepositAccNo() As String
            Return Config.getDBOptionValue("XeroDepositAccNo", String.Empty)
        End Function

        Public Shared Sub SetXeroDepositAccNo(value As String)
            Config.setDBOptionValue("XeroDepositAccNo", value)
        End Sub

        Private Shared Function GetBoolean(optionName As String) As Boolean
            ' When the option is missing, the default text "False" is used. Lower-casing makes
            ' "True" and "TRUE" read true, while any other text, such as "1" or "yes", reads
            ' false.
            Return Config.getDBOptionValue(optionName, "False").ToLower() = "true"
        End Function

        Private Shared Sub SetBoolean(optionName As String, value As Boolean)
            ' Boolean.ToString writes "True" or "False", which GetBoolean reads back after
            ' lower-casing.
            Config.setDBOptionValue(optionName, value.ToString())
        End Sub

    End Class

End Namespace
