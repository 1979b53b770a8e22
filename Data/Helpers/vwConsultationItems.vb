Imports DevExpress.Xpo.DB

Namespace vellaLix.Data

    ''' <summary>
    ''' The items an appointment can be booked as, by description: ItemGUID, ItemCode, ItemDescription,
    ''' ItemSellPrice, GroupConsultation, ItemColour (the colour shown for the item on the calendar, as
    ''' an ARGB integer).
    ''' </summary>
    Public Class vwConsultationItems

        Private Const ItemsSql As String =
            "SELECT ItemGUID, ItemCode, ItemDescription, ItemSellPrice, GroupConsultation, ItemColour " &
            "FROM Items ORDER BY ItemDescription"

        Public Shared Function GetData() As XPDataView
            Return Query.DataView(ItemsSql,
                                  {Query.Column("ItemGUID", GetType(Guid)), Query.Column("ItemCode", GetType(String)),
                                   Query.Column("ItemDescription", GetType(String)), Query.Column("ItemSellPrice", GetType(Decimal)),
                                   Query.Column("GroupConsultation", GetType(Boolean)), Query.Column("ItemColour", GetType(Integer))})
        End Function

        ''' <summary>The same rows as GetData, as one result set.</summary>
        Public Shared Function GetSelectedData() As SelectedData
            Return Query.Run(ItemsSql, New Object() {})
        End Function

    End Class

End Namespace
