Namespace vellaLix.Data

    ''' <summary>The items with the account each is booked to.</summary>
    Public Class vwAccountItems

        ''' <summary>ItemGUID, ItemCode, ItemDescription, ItemSellPrice, AccountGUID; by account, then item code.</summary>
        Public Shared Function GetData() As XPDataView
            Return Query.DataView("SELECT ItemGUID, ItemCode, ItemDescription, ItemSellPrice, AccountGUID FROM Items ORDER BY AccountGUID, ItemCode",
                                  {Query.Column("ItemGUID", GetType(Guid)), Query.Column("ItemCode", GetType(String)),
                                   Query.Column("ItemDescription", GetType(String)), Query.Column("ItemSellPrice", GetType(Decimal)),
                                   Query.Column("AccountGUID", GetType(Guid))})
        End Function

    End Class

End Namespace
