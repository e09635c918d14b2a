Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl
Imports DbUtilsModule

''' <summary>
''' Groups shared functions that turn their arguments into SQL text and run it through the CDBUtil
''' helper on the MySqlConnection they are given. The class holds no state, so each call depends
''' only on its arguments, the database contents and the current clock. Methods that take a
''' MySqlTransaction pass it to every statement they run, so all of their reads and writes join the
''' caller's transaction.
''' </summary>
Public Class ClsPromotion

#Region "Promotion"
    ''' <summary>
    ''' Returns the highest PriceGroupID itself, not the next free one. An empty table yields 1, so
    ''' an empty table and a table whose only ID is 1 give the same answer. Example: IDs 3 and 7
    ''' return 7.
    ''' </summary>
    Public Shared Function GetMaxPriceGroupID(ByVal objCnn As MySqlConnection, ByVal objDB As CDBUtil) As Integer
        Dim tb As New DataTable
        Dim sqlStr As String = "SELECT MAX(PriceGroupID)as PriceGroupID FROM PromotionPriceGroup"
        tb = objDB.List(sqlStr, objCnn)
        ' MAX without GROUP BY always produces exactly one row, even when the table is empty, so
        ' Rows(0) exists. Its value is DBNull when there is nothing to aggregate.
        If IsDBNull(tb.Rows(0).Item(0)) Then
            Return 1
        Else
            ' The Object cell is converted to Integer on return through implicit late-bound
            ' conversion.
            Return tb.Rows(0).Item(0)
        End If
    End Function
    ''' <summary>
    ''' Same pattern as GetMaxPriceGroupID, applied to PromotionLevels: it returns the current
    ''' maximum level ID, or 1 when there are no levels.
    ''' </summary>
    Public Shared Function GetMaxPromotionLevelID(ByVal objCnn As MySqlConnection, ByVal objDB As CDBUtil) As Integer
        Dim tb As New DataTable
        Dim sqlStr As String = "SELECT MAX(PromotionLevelID)as MaxID FROM PromotionLevels"
        tb = objDB.List(sqlStr, objCnn)
        If IsDBNull(tb.Rows(0).Item(0)) Then
            Return 1
        Else
            Return tb.Rows(0).Item(0)
        End If
    End Function

    ''' <summary>
    ''' Active selects the listing. -1 returns every non-deleted group. 1 returns activated groups
    ''' that have not expired, 2 returns deactivated groups that have not expired, and 3 returns
    ''' expired groups. Any other value matches no Case, so sqlStr keeps the expired-groups query
    ''' built first, which has only three columns. TypeID 7 is excluded from every Case;
    ''' InsertPromotionLevel creates its per-level sub groups with TypeID 7, so those rows stay out
    ''' of these lists.
    ''' </summary>
    Public Shared Function GetPromotionPriceGroup(ByVal objCnn As MySqlConnection, ByVal objDB As CDBUtil, ByVal Active As Integer) As DataTable
        Dim tb As New DataTable
        Dim sqlStr As String
        Dim checkstr As String
        Dim Condtr As String = ""
        ' Finds groups whose end date is before today. A NULL pricetodate never satisfies the
        ' comparison, so open-ended promotions are never counted as expired.
        sqlStr = "select pricegroupid,promotionpricename,pricetodate from promotionpricegroup where deleted = 0 and pricetodate <" & DbUtils.FormatDate(Now)
        tb = objDB.List(sqlStr, objCnn)
        If tb.Rows.Count > 0 Then
            ' Joins the expired IDs into a comma list. For example, rows 4, 9 and 12 give
            ' "4,9,12".
            For i = 0 To tb.Rows.Count - 1
                If Condtr = "" Then
                    Condtr = CStr(tb.Rows(i).Item("pricegroupid"))
                Else : Condtr = Condtr & "," & tb.Rows(i).Item("Pricegroupid")
                End If
            Next
        End If
        checkstr = ""
        ' When nothing has expired the clause is left empty, because "not in()" with an empty list
        ' would be invalid SQL. Otherwise it becomes " And pricegroupid not in(4,9,12)", which
        ' excludes expired groups from the active and inactive listings.
        If Condtr = "" Then
            checkstr = ""
        Else : checkstr = " And pricegroupid not in(" & Condtr & ")"
        End If
        Select Case Active
            Case -1
                ' Two columns are added for display. Active holds the button label chosen by the
                ' current Activated value. ActivePermission is the inverse of Activated as text
                ' ('1' when the row is 0, '0' when it is 1), which is the value that flips the
                ' flag.
                sqlStr = "Select *,case Activated when 0 then 'กดเพื่ออนุญาต' When 1 then 'กดเพื่อไม่อนุญาต' End as Active,case Activated when 0 then '1' When 1 then '0' End as ActivePermission From promotionpricegroup Where Deleted=0 And TypeID not in(7)"
            Case 1
                sqlStr = "Select *,case Activated when 0 then 'กดเพื่ออนุญาต' When 1 then 'กดเพื่อไม่อนุญาต' End as Active,case Activated when 0 then '1' When 1 then '0' End as ActivePermission From promotionpricegroup Where Deleted=0 And TypeID not in(7) And Activated=1" & checkstr
            Case 2
                sqlStr = "Select *,case Activated when 0 then 'กดเพื่ออนุญาต' When 1 then 'กดเพื่อไม่อนุญาต' End as Active,case Activated when 0 then '1' When 1 then '0' End as ActivePermission From promotionpricegroup Where Deleted=0 And TypeID not in(7) And Activated=0" & checkstr
            Case 3
                sqlStr = "Select *,case Activated when 0 then 'กดเพื่ออนุญาต' When 1 then 'กดเพื่อไม่อนุญาต' End as Active,case Activated when 0 then '1' When 1 then '0' End as ActivePermission From promotionpricegroup Where Deleted=0 And TypeID not in(7) and pricetodate <" & DbUtils.FormatDate(Now)
        End Select
        Return objDB.List(sqlStr, objCnn)
    End Function

    ''' <summary>
    ''' Joins each level of the parent group PriceGroupID to the PromotionPriceGroup row named by
    ''' its SubPriceGroupID. Each result row therefore carries both the level's range and the sub
    ''' group's discount settings. Active -1 skips the activation filter; 0 or 1 filters on the sub
    ''' group's Activated flag. Because of "Select *", columns present in both tables, such as
    ''' PriceGroupID, appear twice.
    ''' </summary>
    Public Shared Function GetPromotionLevels(ByVal objCnn As MySqlConnection, ByVal objDB As CDBUtil, ByVal PriceGroupID As Integer, ByVal Active As Integer) As DataTable
        Dim sqlStr As String = "SELECT * ,case Activated when 0 then 'กดเพื่ออนุญาต' When 1 then 'กดเพื่อไม่อนุญาต' End as Active,case Activated when 0 then '1' When 1 then '0' End as ActivePermission FROM PromotionPriceGroup pp, Promotionlevels pl WHERE pp.Deleted=0 And pl.SubPriceGroupID=pp.PriceGroupID And pl.PriceGroupID=" & PriceGroupID
        If Active > -1 Then
            sqlStr = sqlStr & " And pp.Activated=" & Active
        End If
        Return objDB.List(sqlStr, objCnn)
    End Function

    ''' <summary>
    ''' Returns no rows when the group is soft-deleted or does not exist.
    ''' </summary>
    Public Shared Function GetPromotionPriceGroupForEdit(ByVal objCnn As MySqlConnection, ByVal objDB As CDBUtil, ByVal PriceGroupID As Integer) As DataTable
        Dim sqlStr As String = "Select * From promotionpricegroup Where Deleted=0 And PriceGroupID=" & PriceGroupID
        Return objDB.List(sqlStr, objCnn)
    End Function

    ''' <summary>
    ''' Writes the given flag and stamps UpdateDate. It returns True whether or not any row matched.
    ''' There is no Try block, so an exception from sqlExecute reaches the caller.
    ''' </summary>
    Public Shared Function ActivatePromotion(ByVal objCnn As MySqlConnection, ByVal objDB As CDBUtil, ByVal PriceGroupID As Integer, ByVal CheckActivated As Integer) As Boolean
        Dim sqlStr As String = "Update promotionpricegroup Set Activated=" & CheckActivated & ",UpDateDate=" & DbUtils.FormatDateTime(Now) & " Where PriceGroupID=" & PriceGroupID
        objDB.sqlExecute(sqlStr, objCnn)
        Return True
    End Function

    ''' <summary>
    ''' Soft delete: the row stays in place with Deleted=1. Every listing that filters on Deleted=0
    ''' hides it, while MAX-based ID lookups still count it.
    ''' </summary>
    Public Shared Function DeletePromotion(ByVal objCnn As MySqlConnection, ByVal objDB As CDBUtil, ByVal PriceGroupID As Integer) As Boolean
        Dim sqlStr As String = "Update promotionpricegroup Set Deleted=1,UpDateDate=" & DbUtils.FormatDateTime(Now) & " Where PriceGroupID=" & PriceGroupID
        objDB.sqlExecute(sqlStr, objCnn)
    End Function

    ''' <summary>
    ''' Builds the column list and the VALUES list in the same order. The optional PriceToDate,
    ''' PriceFromTime and PriceToTime columns are added only when their argument is non-empty, and
    ''' their values are appended under the same tests, so the two lists stay aligned. Dates are
    ''' expected as day/month/year split on "/", and times as hour:minute split on ":". Any
    ''' exception, such as a malformed date string, an index out of range or an impossible date, is
    ''' caught and turned into False. Parsing happens before sqlExecute, so nothing is written in
    ''' that case.
    ''' </summary>
    Public Shared Function InsertPromotion(ByVal objCnn As MySqlConnection, ByVal objDB As CDBUtil, ByVal PromotionPriceName As String, ByVal PriceFromDate As String, ByVal PriceToDate As String, ByVal PriceFromTime As String, ByVal PriceToTime As String, ByVal WeeklyString As String, ByVal MonhtlyString As String, ByVal Activated As Integer, ByVal AllowOtherPromo As Integer, ByVal AllowOtherPromoSameLV As Integer, ByVal StaffID As Integer, ByVal AmountType As Integer) As Boolean
        Try
            ' The clock is captured once so both time values below are built on the same year and
            ' month.
            Dim longDate As Date = Now
            Dim sqlStr As String = "Insert Into promotionpricegroup(PromotionPriceName,PriceFromDate"
            ' The order of these optional columns must match the order of the value blocks that
            ' follow, or values would land in the wrong columns.
            If Not PriceToDate = "" Then : sqlStr = sqlStr & ",PriceToDate" : End If
            If Not PriceFromTime = "" Then : sqlStr = sqlStr & ",PriceFromTime" : End If
            If Not PriceToTime = "" Then : sqlStr = sqlStr & ",PriceToTime" : End If
            ' Apostrophes in the name are doubled so the quoted SQL literal is not cut short.
            sqlStr = sqlStr & ",WeeklyString,MonthlyString,Activated,AllowOtherPromo,AllowOtherPromoSameLV,InputBy,UpdateBy,InsertDate,UpdateDate,AmountType)Values('" + PromotionPriceName.Replace("'", "''") + "'"
            ' PriceFromDate is always in the column list, so an empty argument still supplies a
            ' value: today's date.
            If Not PriceFromDate = "" Then
                Dim validFromDate() As String = PriceFromDate.Split("/")
                ' Parts are passed as year, month, day using indexes 2, 1 and 0, with implicit
                ' string-to-integer conversion. A non-numeric part or an impossible day throws,
                ' and the Catch block reports it as False.
                Dim dtFromDate As New Date(validFromDate(2), validFromDate(1), validFromDate(0))
                sqlStr = sqlStr & "," & DbUtils.FormatDate(dtFromDate)
            Else
                sqlStr = sqlStr & "," & DbUtils.FormatDate(Now)
            End If
            If Not PriceToDate = "" Then
                Dim validToDate() As String = PriceToDate.Split("/")
                Dim dtToDate As New Date(validToDate(2), validToDate(1), validToDate(0))
                sqlStr = sqlStr & "," & DbUtils.FormatDate(dtToDate)
            End If
            If Not PriceFromTime = "" Then
                Dim validFromTime() As String = PriceFromTime.Split(":")
                ' Only the hour and minute carry meaning. Year and month come from the captured
                ' clock and the day is fixed at 1. For example, "09:30" becomes the first of the
                ' current month at 09:30:00.
                Dim dtFromTime As New Date(longDate.Year, longDate.Month, 1, validFromTime(0), validFromTime(1), 0)
                sqlStr = sqlStr & "," & DbUtils.FormatDateTime(dtFromTime)
            End If

            If Not PriceToTime = "" Then
                Dim validToTime() As String = PriceToTime.Split(":")
                Dim dtToTime As New Date(longDate.Year, longDate.Month, 1, validToTime(0), validToTime(1), 0)
                sqlStr = sqlStr & "," & DbUtils.FormatDateTime(dtToTime)
            End If
            ' An empty schedule string is stored as NULL rather than as an empty quoted string.
            If WeeklyString = "" Then
                sqlStr = sqlStr & ",NULL"
            Else
                sqlStr = sqlStr & ",'" & Replace(WeeklyString, "'", "''") & "'"
            End If
            If MonhtlyString = "" Then
                sqlStr = sqlStr & ",NULL"
            Else
                sqlStr = sqlStr & ",'" & Replace(MonhtlyString, "'", "''") & "'"
            End If
            ' StaffID fills both InputBy and UpdateBy, and both audit timestamps get the current
            ' time. The final order (Activated, AllowOtherPromo, AllowOtherPromoSameLV, InputBy,
            ' UpdateBy, InsertDate, UpdateDate, AmountType) matches the column list built earlier.
            sqlStr = sqlStr & "," & Activated & "," & AllowOtherPromo & "," & AllowOtherPromoSameLV & "," & StaffID & "," & StaffID & "," & DbUtils.FormatDateTime(Now) & "," & DbUtils.FormatDateTime(Now) & "," & AmountType & ")"
            objDB.sqlExecute(sqlStr, objCnn)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Unlike InsertPromotion, every header column is always assigned. An empty optional argument
    ''' writes NULL and clears the stored value instead of leaving it unchanged, and an empty
    ''' from-date resets PriceFromDate to today. AmountType, InputBy and InsertDate are not touched.
    ''' There is no Try block, so a malformed date or time string throws to the caller before
    ''' anything is written.
    ''' </summary>
    Public Shared Function UpdatePromotion(ByVal objCnn As MySqlConnection, ByVal objDB As CDBUtil, ByVal PriceGroupID As Integer, ByVal PromotionPriceName As String, ByVal PriceFromDate As String, ByVal PriceToDate As String, ByVal PriceFromTime As String, ByVal PriceToTime As String, ByVal WeeklyString As String, ByVal MonhtlyString As String, ByVal Activated As Integer, ByVal AllowOtherPromo As Integer, ByVal AllowOtherPromoSameLV As Integer, ByVal StaffID As Integer) As Boolean
        Dim longDate As Date = Now
        Dim sqlStr As String = "Update promotionpricegroup Set PromotionPriceName='" + PromotionPriceName.Replace("'", "''") + "'"
        If Not PriceFromDate = "" Then
            Dim validFromDate() As String = PriceFromDate.Split("/")
            Dim dtFromDate As New Date(validFromDate(2), validFromDate(1), validFromDate(0))
            sqlStr = sqlStr & ",PriceFromDate=" & DbUtils.FormatDate(dtFromDate)
        Else
            sqlStr = sqlStr & ",PriceFromDate=" & DbUtils.FormatDate(Now)
        End If
        If Not PriceToDate = "" Then
            Dim validToDate() As String = PriceToDate.Split("/")
            Dim dtToDate As New Date(validToDate(2), validToDate(1), validToDate(0))
            sqlStr = sqlStr & ",PriceToDate=" & DbUtils.FormatDate(dtToDate)
        Else
            sqlStr = sqlStr & ",PriceToDate=NULL"
        End If
        If Not PriceFromTime = "" Then
            Dim validFromTime() As String = PriceFromTime.Split(":")
            ' As in InsertPromotion, only the hour and minute are meaningful; the date part is day
            ' 1 of the current month.
            Dim dtFromTime As New Date(longDate.Year, longDate.Month, 1, validFromTime(0), validFromTime(1), 0)
            sqlStr = sqlStr & ",PriceFromTime=" & DbUtils.FormatDateTime(dtFromTime)
        Else
            sqlStr = sqlStr & ",PriceFromTime=NULL"
        End If
        If Not PriceToTime = "" Then
            Dim validToTime() As String = PriceToTime.Split(":")
            Dim dtToTime As New Date(longDate.Year, longDate.Month, 1, validToTime(0), validToTime(1), 0)
            sqlStr = sqlStr & ",PriceToTime=" & DbUtils.FormatDateTime(dtToTime)
        Else
            sqlStr = sqlStr & ",PriceToTime=NULL"
        End If
        If WeeklyString = "" Then
            sqlStr = sqlStr & ",WeeklyString=NULL"
        Else
            sqlStr = sqlStr & ",WeeklyString='" & Replace(WeeklyString, "'", "''") & "'"
        End If
        If MonhtlyString = "" Then
            sqlStr = sqlStr & ",MonthlyString=NULL"
        Else
            sqlStr = sqlStr & ",MonthlyString='" & Replace(MonhtlyString, "'", "''") & "'"
        End If
        ' UpdateBy and UpDateDate record who changed the row and when. The WHERE clause limits the
        ' update to the one group.
        sqlStr = sqlStr & ",Activated=" & Activated & ",AllowOtherPromo=" & AllowOtherPromo & ",AllowOtherPromoSameLV=" & AllowOtherPromoSameLV & ",UpdateBy=" & StaffID & ",UpDateDate=" & DbUtils.FormatDateTime(Now) & " Where PriceGroupID=" & PriceGroupID
        objDB.sqlExecute(sqlStr, objCnn)
        Return True
    End Function

    ''' <summary>
    ''' Rewrites the discount-rule columns of a group inside the caller's transaction and leaves the
    ''' header fields set by UpdatePromotion as they are. This overload also sets PriceType.
    ''' </summary>
    Public Shared Function UpdatePromotionPriceGroup(ByVal objCnn As MySqlConnection, ByVal objDB As CDBUtil, ByVal dbTrans As MySqlTransaction, _
                                                     ByVal PriceGroupID As Integer, _
                                                     ByVal TypeID As Integer, _
                                                     ByVal PercentDiscount As Integer, _
                                                     ByVal DiscountAmount As Integer, _
                                                     ByVal OverPrice As Integer, _
                                                     ByVal Updateby As Integer, _
                                                     ByVal AmountType As Integer, _
                                                     ByVal NPromotionBaseOn As Integer, _
                                                     ByVal NPromotionAmountTypeProduct As Integer, _
                                                     ByVal DiscountFromMinPriceToMax As Integer, _
                                                     ByVal ProductAmount As Integer, _
                                                     ByVal PriceAmount As Integer, _
                                                     ByVal BonusProductAmount As Integer, _
                                                     ByVal PriceType As Integer) As Boolean
        Dim sqlStr As String = "UPDATE PromotionPriceGroup SET TypeID=" & TypeID & ",PercentDiscount=" & PercentDiscount & ",DiscountAmount=" & DiscountAmount & ",OverPrice=" & OverPrice & ",UpdateBy=" & Updateby & ",AmountType=" & AmountType & ",NPromotionBaseOn=" & NPromotionBaseOn & ",NPromotionAmountTypeProduct=" & NPromotionAmountTypeProduct & ",DiscountFromMinPriceToMax=" & DiscountFromMinPriceToMax & ",ProductAmount=" & ProductAmount & ",PriceAmount=" & PriceAmount & ",BonusProductAmount=" & BonusProductAmount & ",UpdateDate=" & DbUtils.FormatDateTime(Now) & ",PriceType=" & PriceType & " WHERE PriceGroupID=" & PriceGroupID
        objDB.sqlExecute(sqlStr, objCnn, dbTrans)
    End Function

    ''' <summary>
    ''' Same update as the overload above without PriceType, so that column keeps its stored value.
    ''' </summary>
    Public Shared Function UpdatePromotionPriceGroup(ByVal objCnn As MySqlConnection, ByVal objDB As CDBUtil, ByVal dbTrans As MySqlTransaction, _
                                                     ByVal PriceGroupID As Integer, _
                                                     ByVal TypeID As Integer, _
                                                     ByVal PercentDiscount As Integer, _
                                                     ByVal DiscountAmount As Integer, _
                                                     ByVal OverPrice As Integer, _
                                                     ByVal Updateby As Integer, _
                                                     ByVal AmountType As Integer, _
                                                     ByVal NPromotionBaseOn As Integer, _
                                                     ByVal NPromotionAmountTypeProduct As Integer, _
                                                     ByVal DiscountFromMinPriceToMax As Integer, _
                                                     ByVal ProductAmount As Integer, _
                                                     ByVal PriceAmount As Integer, _
                                                     ByVal BonusProductAmount As Integer) As Boolean
        Dim sqlStr As String = "UPDATE PromotionPriceGroup SET TypeID=" & TypeID & ",PercentDiscount=" & PercentDiscount & ",DiscountAmount=" & DiscountAmount & ",OverPrice=" & OverPrice & ",UpdateBy=" & Updateby & ",AmountType=" & AmountType & ",NPromotionBaseOn=" & NPromotionBaseOn & ",NPromotionAmountTypeProduct=" & NPromotionAmountTypeProduct & ",DiscountFromMinPriceToMax=" & DiscountFromMinPriceToMax & ",ProductAmount=" & ProductAmount & ",PriceAmount=" & PriceAmount & ",BonusProductAmount=" & BonusProductAmount & ",UpdateDate=" & DbUtils.FormatDateTime(Now) & " WHERE PriceGroupID=" & PriceGroupID
        objDB.sqlExecute(sqlStr, objCnn, dbTrans)
    End Function

    ''' <summary>
    ''' Adds one PromotionLink row inside the caller's transaction. This method does no duplicate
    ''' check, so calling it twice with the same pair issues two inserts.
    ''' </summary>
    Public Shared Function SetPromotionLink(ByVal objCnn As MySqlConnection, ByVal objDB As CDBUtil, ByVal dbTrans As MySqlTransaction, ByVal PriceGroupID As Integer, ByVal LinkID As Integer) As Boolean
        objDB.sqlExecute("INSERT INTO PromotionLink(PriceGroupID,LinkID)VALUES(" & PriceGroupID & "," & LinkID & ")", objCnn, dbTrans)
    End Function
#End Region

#Region "PromotionShopLinks"
    ''' <summary>
    ''' Parses the trimmed text as a Long in the invariant culture and writes it back out, so only
    ''' an optional sign and digits are passed on. For example, " 0042 " becomes "42". Non-numeric
    ''' text throws FormatException, a value outside the Long range throws OverflowException, and
    ''' Nothing throws on Trim.
    ''' </summary>
    Private Shared Function ToId(ByVal id As String) As String
        Return Long.Parse(id.Trim(), System.Globalization.NumberStyles.Integer, System.Globalization.CultureInfo.InvariantCulture).ToString(System.Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Splits on commas, skips blank pieces and normalises each remaining piece through ToId. For
    ''' example, "0,12, ,7," gives "0,12,7", and Nothing gives an empty string. One bad piece
    ''' throws, and no partial list is returned.
    ''' </summary>
    Private Shared Function ToIdList(ByVal ids As String) As String
        If ids Is Nothing Then Return ""
        Dim parts As New System.Collections.Generic.List(Of String)
        For Each part As String In ids.Split(","c)
            If part.Trim() <> "" Then
                parts.Add(ToId(part))
            End If
        Next
        Return String.Join(",", parts.ToArray())
    End Function

    Public Shared Function GetShopType(ByVal objCnn As MySqlConnection, ByVal objDB As CDBUtil) As DataTable
        ' ShopTypeID>=1 leaves out type rows numbered 0 or below. Results follow the configured
        ' ShopTypeOrdering.
        Dim sqlStr As String = "Select * from shoptype Where ShopTypeID>=1 And Deleted=0 Order by ShopTypeOrdering"
        Return objDB.List(sqlStr, objCnn)
    End Function

    ''' <summary>
    ''' Lists shops that are not in ShopList, such as those already chosen. ShopTypeID -1 means
    ''' every type. ProductlevelID 1 and below are always excluded, along with non-shop and deleted
    ''' product levels.
    ''' </summary>
    Public Shared Function GetShop(ByVal objCnn As MySqlConnection, ByVal objDB As CDBUtil, ByVal ShopTypeID As Integer, ByVal ShopList As String) As DataTable
        Dim sqlStr As String = "Select ProductlevelID,concat(Productlevelcode ,':', ProductlevelName) as ProductlevelName From productlevel Where IsShop=1 And Deleted=0 And ProductlevelID >1"
        If ShopTypeID > -1 Then
            sqlStr = sqlStr & " And ShopTypeID=" & ShopTypeID
        End If
        ' The "0," prefix keeps the NOT IN list non-empty even when ShopList is empty or Nothing,
        ' since ToIdList("0,") gives "0". Zero never matches a listed shop because IDs must exceed
        ' 1.
        sqlStr = sqlStr & " And ProductlevelID not in(" & ToIdList("0," & ShopList) & ") Order By ProductlevelCode"
        Return objDB.List(sqlStr, objCnn)
    End Function

    ''' <summary>
    ''' Returns the shops linked to the promotion through promotionshoplink, labelled as code:name
    ''' and sorted by code.
    ''' </summary>
    Public Shared Function GetShopList(ByVal objCnn As MySqlConnection, ByVal objDB As CDBUtil, ByVal PromotionID As Integer) As DataTable
        Dim sqlStr As String = "Select pl.ProductlevelID,concat(pl.ProductlevelCode ,':', pl.ProductlevelName) As ProductlevelName From productlevel pl, promotionshoplink sl Where pl.ProductlevelID=sl.ShopID And pl.IsShop=1 And sl.PriceGroupID=" & PromotionID & " Order by pl.ProductlevelCode"
        Return objDB.List(sqlStr, objCnn)
    End Function

    ''' <summary>
    ''' Replaces the shop links of the promotion and of each level sub group with the items selected
    ''' in SelColList. SelColList is late bound: it must expose Items.Count and items with a Value
    ''' property. A PromoID of zero or less does nothing. Example: promotion 5 has levels with sub
    ''' groups 11 and 12, and shops 3 and 8 are selected. The links become (11,3), (11,8), (12,3),
    ''' (12,8), (5,3) and (5,8). Each statement is issued separately with no transaction parameter.
    ''' </summary>
    Public Shared Function ApplyPromoToShop(ByVal objCnn As MySqlConnection, ByVal objDB As CDBUtil, ByVal ColList As Object, ByVal SelColList As Object, ByVal PromoID As Integer, ByVal StaffID As Integer) As Boolean
        If PromoID > 0 Then
            Dim dtSubPromo As New DataTable
            ' Each level row's SubPriceGroupID points at the PromotionPriceGroup row
            ' InsertPromotionLevel created for that level, and those rows carry their own shop
            ' links.
            dtSubPromo = objDB.List("select * from promotionlevels where pricegroupid=" & PromoID, objCnn)
            If dtSubPromo.Rows.Count > 0 Then
                For i = 0 To dtSubPromo.Rows.Count - 1
                    ' All sub group links are removed before any inserts, so a sub group shared by
                    ' two levels does not lose links inserted for the earlier level.
                    objDB.sqlExecute("Delete From PromotionShopLink Where PriceGroupID=" & dtSubPromo.Rows(i)("SubPriceGroupID").ToString, objCnn)
                Next
                For i = 0 To dtSubPromo.Rows.Count - 1
                    For x As Integer = 0 To SelColList.Items.Count - 1
                        ' ToId must accept each selected Value. A non-numeric value throws part
                        ' way through, and the deletes and inserts already run stay as they are.
                        objDB.sqlExecute("Insert Into PromotionShopLink (PriceGroupID,ShopID) values (" & dtSubPromo.Rows(i)("SubPriceGroupID").ToString + "," + ToId(CStr(SelColList.Items(x).Value)) + ")", objCnn)
                    Next
                Next
            End If
            ' The parent's own links are replaced after its sub groups', using the same selection.
            objDB.sqlExecute("Delete From PromotionShopLink Where pricegroupid=" & PromoID.ToString, objCnn)
            For i = 0 To SelColList.Items.Count - 1
                objDB.sqlExecute("Insert Into PromotionShopLink (PriceGroupID,ShopID) values (" + PromoID.ToString + "," + ToId(CStr(SelColList.Items(i).Value)) + ")", objCnn)
            Next
            ' Touches the parent's UpdateDate so the link change shows as an edit of the
            ' promotion.
            objDB.sqlExecute("Update promotionpricegroup Set UpdateDate=" & DbUtils.FormatDateTime(Now) & " Where pricegroupid=" & PromoID.ToString, objCnn)
        End If
    End Function

    ''' <summary>
    ''' Fills the two ByRef tables: SelColData receives the shops linked to PromoID and ColData
    ''' receives the remaining eligible shops. The ShopTypeID filter applies only to ColData, so
    ''' linked shops of every type are still shown. Unlike GetShop, a ShopTypeID of 0 or less means
    ''' no type filter. Every path that completes returns "Ok".
    ''' </summary>
    Public Shared Function PromoShopLink(ByVal objCnn As MySqlConnection, ByVal objDB As CDBUtil, ByRef ColData As DataTable, ByRef SelColData As DataTable, ByVal PromoID As Integer, ByVal ShopTypeID As Integer) As String
        Dim LinkedShopIDs As String = ""
        Dim Sql As String = ""
        Dim LinkData As DataTable = objDB.List("select * from ProductLevel a, PromotionShopLink b where a.ProductLevelID=b.ShopID AND a.Deleted=0 AND a.IsShop=1 AND a.ProductLevelID > 1 AND b.PriceGroupID=" & PromoID.ToString, objCnn)
        ' Builds a list with a leading comma, for example ",3,8", which is fixed up below.
        For i = 0 To LinkData.Rows.Count - 1
            LinkedShopIDs = LinkedShopIDs & "," & LinkData.Rows(i)("ProductLevelID").ToString
        Next
        ' Putting "0" in front turns ",3,8" into "0,3,8", and a promotion with no links gets just
        ' "0". IN and NOT IN therefore always have at least one entry, and 0 matches no shop
        ' because IDs must exceed 1.
        If Not LinkedShopIDs = "" Then
            LinkedShopIDs = "0" & LinkedShopIDs
        Else
            LinkedShopIDs = "0"
        End If
        If ShopTypeID > 0 Then
            Sql = Sql & " AND ShopTypeID=" & ShopTypeID.ToString
        End If
        Dim SelOrderStr As String = "select ProductLevelID,ProductLevelName,concat(ProductLevelCode ,':' , ProductLevelName) As ShopName from ProductLevel WHERE Deleted=0 AND IsShop=1 AND ProductLevelID > 1 AND ProductLevelID IN (" & LinkedShopIDs & ") Order by ProductLevelCode"
        SelColData = objDB.List(SelOrderStr, objCnn)
        ' The same eligibility filters as SelColData, inverted on the linked IDs, so a shop
        ' appears in exactly one of the two tables.
        Dim OrderStr As String = "select ProductLevelID,ProductLevelName,concat(ProductLevelCode ,':' , ProductLevelName) As ShopName from ProductLevel WHERE Deleted=0 AND IsShop=1 AND ProductLevelID > 1 AND ProductLevelID NOT IN (" & LinkedShopIDs & ")" & Sql & " Order by ProductLevelCode"
        ColData = objDB.List(OrderStr, objCnn)
        Return "Ok"
    End Function
#End Region

#Region "PromotionDiscountProductGroupSetting"

    ''' <summary>
    ''' Returns True when a row already exists for this group and settings table with exactly the
    ''' same seven product codes. Matching is by string equality, so an empty argument matches only
    ''' a stored empty string, not NULL. This lets a duplicate be detected before
    ''' InsertPromotionDiscountProductGroupSetting runs.
    ''' </summary>
    Public Shared Function CheckInsertPromotionDiscountProductGroupSetting(ByVal objCnn As MySqlConnection, ByVal objDB As CDBUtil, _
                                                                           ByVal ProductClassCode As String, ByVal ProductModelCode As String, _
                                                                            ByVal ProductDeptCode As String, ByVal ProductSubDeptCode As String, _
                                                                            ByVal ProductYear As String, ByVal ProductSeason As String, _
                                                                            ByVal ProductSubClassCode As String, ByVal PriceGroupID As Integer, _
                                                                            ByVal PromotionSettingTable As Integer) As Boolean

        Dim dtCheckInsert As New DataTable
        Dim sqlstrCheckProductGroupCode As String = "Select * From promotiondiscountproductgroupsetting Where ProductDeptCode='" & Replace(ProductDeptCode, "'", "''") & "' " & " And ProductModelCode='" & Replace(ProductModelCode, "'", "''") & _
                    "' And ProductSubClassCode='" & Replace(ProductSubClassCode, "'", "''") & "' And ProductClassCode='" & Replace(ProductClassCode, "'", "''") & "' And ProductSubDeptCode='" & Replace(ProductSubDeptCode, "'", "''") & "' And ProductSeason='" & _
                    Replace(ProductSeason, "'", "''") & "' And ProductYear='" & Replace(ProductYear, "'", "''") & "' And PriceGroupID=" & PriceGroupID & " And PromotionSettingTableID=" & PromotionSettingTable
        dtCheckInsert = objDB.List(sqlstrCheckProductGroupCode, objCnn)
        If dtCheckInsert.Rows.Count > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Inserts one discount rule keyed by the seven product codes. It performs no duplicate check
    ''' of its own. Its parameter order differs from the check function: the group and table IDs
    ''' come first here.
    ''' </summary>
    Public Shared Function InsertPromotionDiscountProductGroupSetting(ByVal objCnn As MySqlConnection, ByVal objDB As CDBUtil, _
                                                                ByVal PriceGroupID As Integer, ByVal PromotionSettinTableID As Integer, _
                                                                ByVal ProductClassCode As String, ByVal ProductModelCode As String, _
                                                                ByVal ProductDeptCode As String, ByVal ProductSubDeptCode As String, _
                                                                ByVal ProductYear As String, ByVal ProductSeason As String, _
                                                                ByVal ProductSubClassCode As String, ByVal DiscountAmount As Integer, _
                                                                ByVal DiscountPercent As Integer, ByVal AmountOrPercent As Integer) As Boolean
        Dim sqlstrInsert As String = "Insert Into PromotionDiscountProductGroupSetting(PriceGroupID,PromotionSettingTableID,ProductClassCode,ProductModelCode,ProductDeptCode,ProductSubDeptCode,ProductYear,ProductSeason,ProductSubClassCode,DiscountAmount,DiscountPercent,AmountOrPercent)Values(" & PriceGroupID & "," & PromotionSettinTableID & ",'" & Replace(ProductClassCode, "'", "''") & "','" & Replace(ProductModelCode, "'", "''") & "','" & Replace(ProductDeptCode, "'", "''") & "','" & Replace(ProductSubDeptCode, "'", "''") & "','" & Replace(ProductYear, "'", "''") & "','" & Replace(ProductSeason, "'", "''") & "','" & Replace(ProductSubClassCode, "'", "''") & "'," & DiscountAmount & "," & DiscountPercent & "," & AmountOrPercent & ")"
        objDB.sqlExecute(sqlstrInsert, objCnn)
    End Function

    ''' <summary>
    ''' Hard delete by the rule's own SettingDiscountID; the row is removed, not flagged.
    ''' </summary>
    Public Shared Function DeletedPromotionDiscountProductGroupSetting(ByVal objCnn As MySqlConnection, ByVal objDB As CDBUtil, ByVal SettingDiscountID As Integer) As Boolean
        Dim sqlStrDelete As String = "Delete From PromotionDiscountProductGroupSetting Where SettingDiscountID=" & SettingDiscountID
        objDB.sqlExecute(sqlStrDelete, objCnn)
    End Function

    ''' <summary>
    ''' Copies the rules for one group and settings table into dtResult and adds a text column,
    ''' Discount, that describes each rule. Columns are added on every call, so dtResult must arrive
    ''' without them; a table that already has them makes Columns.Add throw a duplicate-name
    ''' exception. All the added columns are string-typed. The same dtResult object is filled
    ''' through ByRef and also returned.
    ''' </summary>
    Public Shared Function GetPromotionDiscountProductGroupSetting(ByVal objCnn As MySqlConnection, ByVal objDB As CDBUtil, _
                                                 ByVal PriceGroupID As Integer, ByVal PromotionSettingTableID As Integer, ByRef dtResult As DataTable) As DataTable
        Dim dtDiscount As New DataTable
        Dim rowDiscount As DataRow
        Dim Sql As String = "Select * From PromotionDiscountProductGroupSetting Where PromotionSettingTableID=" & PromotionSettingTableID & " And PriceGroupID =" & PriceGroupID
        dtDiscount = objDB.List(Sql, objCnn)
        dtResult.Columns.Add("SettingDiscountID")
        dtResult.Columns.Add("PriceGroupID")
        dtResult.Columns.Add("PromotionSettingTableID")
        dtResult.Columns.Add("ProductClassCode")
        dtResult.Columns.Add("ProductModelCode")
        dtResult.Columns.Add("ProductDeptCode")
        dtResult.Columns.Add("ProductSubDeptCode")
        dtResult.Columns.Add("ProductYear")
        dtResult.Columns.Add("ProductSeason")
        dtResult.Columns.Add("ProductSubClassCode")
        dtResult.Columns.Add("DiscountAmount")
        dtResult.Columns.Add("DiscountPercent")
        dtResult.Columns.Add("AmountOrPercent")
        dtResult.Columns.Add("Discount")

        For i = 0 To dtDiscount.Rows.Count - 1
            rowDiscount = dtResult.NewRow
            rowDiscount("SettingDiscountID") = dtDiscount.Rows(i)("SettingDiscountID")
            rowDiscount("PriceGroupID") = dtDiscount.Rows(i)("PriceGroupID")
            rowDiscount("PromotionSettingTableID") = dtDiscount.Rows(i)("PromotionSettingTableID")
            rowDiscount("ProductClassCode") = dtDiscount.Rows(i)("ProductClassCode")
            rowDiscount("ProductModelCode") = dtDiscount.Rows(i)("ProductModelCode")
            rowDiscount("ProductDeptCode") = dtDiscount.Rows(i)("ProductDeptCode")
            rowDiscount("ProductSubDeptCode") = dtDiscount.Rows(i)("ProductSubDeptCode")
            rowDiscount("ProductYear") = dtDiscount.Rows(i)("ProductYear")
            rowDiscount("ProductSeason") = dtDiscount.Rows(i)("ProductSeason")
            rowDiscount("ProductSubClassCode") = dtDiscount.Rows(i)("ProductSubClassCode")
            rowDiscount("DiscountAmount") = dtDiscount.Rows(i)("DiscountAmount")
            rowDiscount("DiscountPercent") = dtDiscount.Rows(i)("DiscountPercent")
            rowDiscount("AmountOrPercent") = dtDiscount.Rows(i)("AmountOrPercent")
            ' The branches are tested in order. If AmountOrPercent, DiscountAmount and
            ' DiscountPercent are all 0, the text is "0". Mode 1 shows the percent formatted
            ' "##,###", so 15 shows as 15 followed by "%". Mode 0 with an amount above 0 and a
            ' zero percent shows the amount formatted "##,###.00", so 1250 shows as 1,250.00. Mode
            ' 2 shows the amount as a fixed selling price. Any other combination, such as mode 0
            ' with a non-zero percent, leaves Discount empty.
            If dtDiscount.Rows(i)("AmountOrPercent") = 0 And dtDiscount.Rows(i)("DiscountAmount") = 0 And dtDiscount.Rows(i)("DiscountPercent") = 0 Then
                rowDiscount("Discount") = 0
            ElseIf dtDiscount.Rows(i)("AmountOrPercent") = 1 Then
                rowDiscount("Discount") = "ส่วนลด  " & Format(dtDiscount.Rows(i)("DiscountPercent"), "##,###") & "%"
            ElseIf dtDiscount.Rows(i)("AmountOrPercent") = 0 And dtDiscount.Rows(i)("DiscountAmount") > 0 And dtDiscount.Rows(i)("DiscountPercent") = 0 Then
                rowDiscount("Discount") = "ส่วนลด  " & Format(dtDiscount.Rows(i)("DiscountAmount"), "##,###.00 บาท")
            ElseIf dtDiscount.Rows(i)("AmountOrPercent") = 2 Then
                rowDiscount("Discount") = "ขายที่ราคา  " & Format(dtDiscount.Rows(i)("DiscountAmount"), "##,###.00 บาท")
            End If
            dtResult.Rows.Add(rowDiscount)
        Next
        Return dtResult
    End Function
#End Region

#Region "PromotionPriceGroup"
    ''' <summary>
    ''' Only discount types 1 to 5 are offered. Type 7, used for level sub groups, is never listed.
    ''' </summary>
    Public Shared Function GetPromotionDiscountType(ByVal objCnn As MySqlConnection, ByVal objDB As CDBUtil) As DataTable
        Dim sqlStr As String = "SELECT * FROM promotiondiscounttype Where TypeID in(1,2,3,4,5)"
        Return objDB.List(sqlStr, objCnn)
    End Function

    Public Shared Function GetMemberGroup(ByVal objCnn As MySqlConnection, ByVal objDB As CDBUtil) As DataTable
        Dim sqlStr As String = "Select * From MemberGroup Where Deleted=0"
        Return objDB.List(sqlStr, objCnn)
    End Function

    Public Shared Function GetStaffRole(ByVal objCnn As MySqlConnection, ByVal objDB As CDBUtil) As DataTable
        Dim sqlStr As String = "Select * From StaffRole Where Deleted=0"
        Return objDB.List(sqlStr, objCnn)
    End Function

#End Region

#Region "PromotionLevels"
    ''' <summary>
    ''' Adds one level to parent group PriceGroupID, with every step inside dbTran. First it inserts
    ''' a TypeID 7 PromotionPriceGroup row that holds the level's name and discount settings. It
    ''' then reads that row's ID back, assigns the next PromotionLevels ID, and inserts the level
    ''' row that ties parent and sub group together. Next it copies the parent's shop links onto the
    ''' sub group and finally touches the parent's UpdateDate. Because the reads pass dbTran, they
    ''' see the rows inserted earlier in the same transaction.
    ''' </summary>
    Public Shared Function InsertPromotionLevel(ByVal objCnn As MySqlConnection, ByVal objDB As CDBUtil, ByVal dbTran As MySqlTransaction, ByVal PriceGroupID As Integer, ByVal PromotionPricName As String, ByVal PromotionLevelStart As Integer, ByVal PromotionLevelEnd As Integer, ByVal PercentDiscount As Integer, ByVal DiscountAmount As Integer, ByVal BonusProductAmount As Integer, ByVal AmountType As Integer, ByVal Applied As Integer, ByVal Activated As Integer, ByVal NextReceiptCouponVoucherTypeID As Integer, ByVal StaffID As Integer) As Boolean
        Dim sqlStr As String = "INSERT INTO PromotionPriceGroup(TypeID,PromotionPriceName,PriceFromDate,Activated,InputBy,UpdateBy,InsertDate,UpDateDate,PercentDiscount,DiscountAmount,BonusProductAmount,AmountType,NextReceiptCouponVoucherTypeID)VALUES(7,'" + PromotionPricName.Replace("'", "''") + "'," & DbUtils.FormatDate(Now) & "," & Activated & "," & StaffID & "," & StaffID & "," & DbUtils.FormatDateTime(Now) & "," & DbUtils.FormatDateTime(Now) & "," & PercentDiscount & "," & DiscountAmount & "," & BonusProductAmount & "," & AmountType & "," & NextReceiptCouponVoucherTypeID & ")"
        objDB.sqlExecute(sqlStr, objCnn, dbTran)
        Dim tbprice As New DataTable
        ' The new sub group's ID is taken as the largest PriceGroupID read within the transaction,
        ' so the row just inserted is the one returned.
        sqlStr = "SELECT MAX(PriceGroupID)as PriceGroupID FROM PromotionPriceGroup"
        tbprice = objDB.List(sqlStr, objCnn, dbTran)
        Dim SubPriceGroupID As Integer
        If IsDBNull(tbprice.Rows(0).Item(0)) Then
            SubPriceGroupID = 1
        Else
            SubPriceGroupID = tbprice.Rows(0).Item(0)
        End If
        Dim tb As New DataTable
        Dim MaxID As Integer
        sqlStr = "SELECT MAX(PromotionLevelID)as MaxID FROM PromotionLevels"
        tb = objDB.List(sqlStr, objCnn, dbTran)
        ' Level IDs are assigned here, not by the database: 1 when the table is empty, otherwise
        ' the maximum plus one. For example, existing levels 1 to 4 give 5.
        If IsDBNull(tb.Rows(0).Item(0)) Then
            MaxID = 1
        Else
            MaxID = tb.Rows(0).Item(0) + 1
        End If
        ' SubPriceGroupID links the level to the sub group row created above. Applied is stored as
        ' AppliedOnlyInCurrentLevel.
        sqlStr = "INSERT INTO PromotionLevels(PromotionLevelID,PriceGroupID,PromotionLevelStart,PromotionLevelEnd,SubPriceGroupID,AppliedOnlyInCurrentLevel)VALUES(" & MaxID & "," & PriceGroupID & "," & PromotionLevelStart & "," & PromotionLevelEnd & "," & SubPriceGroupID & "," & Applied & ")"
        objDB.sqlExecute(sqlStr, objCnn, dbTran)
        Dim TempPromotion As New DataTable
        TempPromotion = objDB.List("Select * From PromotionShopLink where Pricegroupid=" & PriceGroupID, objCnn, dbTran)
        ' tb still holds the single-row MAX result, so the outer loop runs once. Each shop linked
        ' to the parent gets one matching link for the new sub group, keeping the level's shop
        ' scope the same as its parent's at creation time.
        If TempPromotion.Rows.Count > 0 Then
            For i = 0 To tb.Rows.Count - 1
                For x As Integer = 0 To TempPromotion.Rows.Count - 1
                    objDB.sqlExecute("Insert Into PromotionShopLink (PriceGroupID,ShopID) values (" & SubPriceGroupID.ToString & "," & TempPromotion.Rows(x)("ShopID").ToString & ")", objCnn, dbTran)
                Next
            Next
        End If
        objDB.sqlExecute("Update promotionpricegroup Set UpdateDate=" & DbUtils.FormatDateTime(Now) & " Where pricegroupid=" & PriceGroupID.ToString, objCnn, dbTran)
    End Function

    ''' <summary>
    ''' Rewrites the name, activation and discount fields of the PromotionPriceGroup row named by
    ''' PriceGroupID. InsertPromotionLevel stores those fields on the level's sub group. The same
    ''' call then updates the range and AppliedOnlyInCurrentLevel of the PromotionLevels row named
    ''' by PromotionLevelID. All three statements run in dbTrans, so they commit or roll back
    ''' together with the caller's work.
    ''' </summary>
    Public Shared Function UpdatePromotionLevel(ByVal objCnn As MySqlConnection, ByVal objDB As CDBUtil, ByVal dbTrans As MySqlTransaction, ByVal PriceGroupID As Integer, ByVal PromotionLevelID As Integer, ByVal PromotionPriceName As String, ByVal PromotionLevelStart As Integer, ByVal PromotionLevelEnd As Integer, ByVal PercentDiscount As Integer, ByVal DiscountAmount As Integer, ByVal BonusProductAmount As Integer, ByVal AmountType As Integer, ByVal Applied As Integer, ByVal Activated As Integer, ByVal NextReceiptCouponVoucherTypeID As Integer, ByVal StaffID As Integer) As Boolean
        Dim sqlStr As String
        sqlStr = "UPDATE PromotionPriceGroup SET PromotionPriceName='" & PromotionPriceName.Replace("'", "''") & "',Activated=" & Activated & ",PercentDiscount=" & PercentDiscount & ",DiscountAmount=" & DiscountAmount & ",BonusProductAmount=" & BonusProductAmount & ",AmountType=" & AmountType & ",UpdateBy=" & StaffID & ",UpdateDate=" & DbUtils.FormatDateTime(Now) & ",NextReceiptCouponVoucherTypeID=" & NextReceiptCouponVoucherTypeID & " WHERE PriceGroupID=" & PriceGroupID
        objDB.sqlExecute(sqlStr, objCnn, dbTrans)
        sqlStr = "UPDATE PromotionLevels SET PromotionLevelStart=" & PromotionLevelStart & ",PromotionLevelEnd=" & PromotionLevelEnd & ",AppliedOnlyInCurrentLevel=" & Applied & " WHERE PromotionLevelID=" & PromotionLevelID
        objDB.sqlExecute(sqlStr, objCnn, dbTrans)
        objDB.sqlExecute("Update promotionpricegroup Set UpdateDate=" & DbUtils.FormatDateTime(Now) & " Where pricegroupid=" & PriceGroupID.ToString, objCnn, dbTrans)
    End Function
#End Region

#Region "Voucher/Coupon"
    ''' <summary>
    ''' Fetches one voucher type by VoucherTypeID within TypeID. VHName joins header and name for
    ''' display, Permission holds the toggle label, and ChangeActivateValue is the inverse of
    ''' Activated as text.
    ''' </summary>
    Public Shared Function GetVoucherCoupon(ByVal objCnn As MySqlConnection, ByVal objDB As CDBUtil, ByVal VoucherTypeID As Integer, ByVal TypeID As Integer) As DataTable
        Dim sqlStr As String = "Select *,concat(VoucherHeader,':',VoucherTypeName) As VHName,case Activated when 0 then 'กดเพื่ออนุญาต' When 1 then 'กดเพื่อไม่อนุญาต' End as Permission,case Activated when 0 then '1' When 1 then '0' End as ChangeActivateValue From Voucherdetail Where Deleted=0 And VoucherTypeID=" & VoucherTypeID & " And TypeID=" & TypeID
        Return objDB.List(sqlStr, objCnn)
    End Function

#Region "Voucher"
    ''' <summary>
    ''' Activate selects the listing: 0 for vouchers whose expiry date has passed, 1 for inactive
    ''' unexpired ones, and 2 for active unexpired ones. Any other value adds no filter to the first
    ''' branch. The UNION then appends never-expiring vouchers. For 1 and 2 those rows are filtered
    ''' on Activated = Activate - 1, so 1 maps to 0 and 2 maps to 1. For 0 or any other value every
    ''' never-expiring voucher is included. UNION also removes the duplicate rows that arise when
    ''' the first branch has no filter.
    ''' </summary>
    Public Shared Function GetVoucherCoupon(ByVal objCnn As MySqlConnection, ByVal objDB As CDBUtil, ByVal TypeID As Integer, _
                                            ByVal Activate As Integer, ByRef ResultText As String) As DataTable
        Dim sqlStr As String = "Select *,concat(VoucherHeader,':',VoucherTypeName) As VHName,case Activated when 0 then 'กดเพื่ออนุญาต' When 1 then 'กดเพื่อไม่อนุญาต' End as Permission, case Activated when 0 then '1' When 1 then '0' End as ChangeActivateValue From Voucherdetail Where Deleted=0 And TypeID=" & TypeID
        Select Case Activate
            Case 0
                ' A NULL ExpireDate never satisfies these comparisons, which is why never-expiring
                ' rows are fetched by the separate UNION branch.
                sqlStr = sqlStr & " And ExpireDate <" & DbUtils.FormatDate(Now)
            Case 1
                sqlStr = sqlStr & " And Activated=0 And ExpireDate >=" & DbUtils.FormatDate(Now)
            Case 2
                sqlStr = sqlStr & " And Activated=1 And ExpireDate >=" & DbUtils.FormatDate(Now)
        End Select

        sqlStr = sqlStr & " Union "
        sqlStr = sqlStr & " Select *,concat(VoucherHeader,':',VoucherTypeName) As VHName,case Activated when 0 then 'กดเพื่ออนุญาต' When 1 then 'กดเพื่อไม่อนุญาต' End as Permission, case Activated when 0 then '1' When 1 then '0' End as ChangeActivateValue From Voucherdetail Where Deleted=0 And TypeID=" & TypeID & " And ExpireDate Is NULL"
        If Activate = 1 Or Activate = 2 Then
            sqlStr = sqlStr & " And Activated=" & (Activate - 1)
        End If

        Return objDB.List(sqlStr, objCnn)
    End Function

    ''' <summary>
    ''' Same listing rules as the second GetVoucherCoupon overload, with both branches limited to
    ''' ReuseCoupon=2.
    ''' </summary>
    Public Shared Function GetVoucherCouponLastReciept(ByVal objCnn As MySqlConnection, ByVal objDB As CDBUtil, ByVal TypeID As Integer, _
                                            ByVal Activate As Integer, ByRef ResultText As String) As DataTable
        Dim sqlStr As String = "Select *,concat(VoucherHeader,':',VoucherTypeName) As VHName,case Activated when 0 then 'กดเพื่ออนุญาต' When 1 then 'กดเพื่อไม่อนุญาต' End as Permission, case Activated when 0 then '1' When 1 then '0' End as ChangeActivateValue From Voucherdetail Where Deleted=0 And ReuseCoupon=2 And TypeID=" & TypeID
        Select Case Activate
            Case 0
                sqlStr = sqlStr & " And ExpireDate <" & DbUtils.FormatDate(Now)
            Case 1
                sqlStr = sqlStr & " And Activated=0 And ExpireDate >=" & DbUtils.FormatDate(Now)
            Case 2
                sqlStr = sqlStr & " And Activated=1 And ExpireDate >=" & DbUtils.FormatDate(Now)
        End Select

        sqlStr = sqlStr & " Union "
        sqlStr = sqlStr & " Select *,concat(VoucherHeader,':',VoucherTypeName) As VHName,case Activated when 0 then 'กดเพื่ออนุญาต' When 1 then 'กดเพื่อไม่อนุญาต' End as Permission, case Activated when 0 then '1' When 1 then '0' End as ChangeActivateValue From Voucherdetail Where Deleted=0 And ReuseCoupon=2 And TypeID=" & TypeID & " And ExpireDate Is NULL"
        If Activate = 1 Or Activate = 2 Then
            sqlStr = sqlStr & " And Activated=" & (Activate - 1)
        End If

        Return objDB.List(sqlStr, objCnn)
    End Function

    ''' <summary>
    ''' The new VoucherTypeID is the current maximum plus one, or 1 for an empty table. Deleted rows
    ''' still count toward the maximum. ExpireDate is parsed as day/month/year split on "/", and an
    ''' empty string stores NULL. There is no Try block, so a malformed date throws before the
    ''' insert.
    ''' </summary>
    Public Shared Function InsertVoucher(ByVal objCnn As MySqlConnection, ByVal objDB As CDBUtil, ByVal VoucherTypeName As String, ByVal VoucherHeader As String, ByVal SoldVoucher As Integer, ByVal ExpireDate As String, ByVal StaffID As Integer, ByVal ReuseCoupon As Integer, ByVal Activated As Integer, ByVal TypeID As Integer, ByVal VoucherHeaderLength As Integer) As Boolean
        Dim tb As New DataTable
        tb = objDB.List("SELECT MAX(VoucherTypeID) FROM VoucherDetail", objCnn)
        Dim NewID As Integer
        If IsDBNull(tb.Rows(0).Item(0)) Then
            NewID = 1
        Else
            NewID = tb.Rows(0).Item(0) + 1
        End If
        Dim sqlStr As String = "INSERT INTO VoucherDetail(VoucherTypeID,VoucherTypeName,VoucherHeader,SoldVoucher,ExpireDate,InputBy,UpdateBy,InsertDate,UpdateDate,ReuseCoupon,Activated,TypeID,VoucherHeaderLength)VALUES(" & NewID & ",'" & VoucherTypeName.Replace("'", "''") & "','" & VoucherHeader.Replace("'", "''") & "'," & SoldVoucher
        If ExpireDate = "" Then
            sqlStr = sqlStr & ",NULL"
        Else
            Dim validToDate() As String = ExpireDate.Split("/")
            ' Parts are passed as year, month, day from indexes 2, 1 and 0.
            Dim dtToDate As New Date(validToDate(2), validToDate(1), validToDate(0))
            sqlStr = sqlStr & "," & DbUtils.FormatDate(dtToDate)
        End If
        ' StaffID fills both InputBy and UpdateBy, and both timestamps get the current time.
        sqlStr = sqlStr & "," & StaffID & "," & StaffID & "," & DbUtils.FormatDateTime(Now) & "," & DbUtils.FormatDateTime(Now) & "," & ReuseCoupon & "," & Activated & "," & TypeID & "," & VoucherHeaderLength & ")"
        objDB.sqlExecute(sqlStr, objCnn)
    End Function

    ''' <summary>
    ''' Soft delete by flag; the row keeps its ID, so InsertVoucher's MAX still counts it.
    ''' </summary>
    Public Shared Function DeleteVoucher(ByVal objCnn As MySqlConnection, ByVal objDB As CDBUtil, ByVal VoucherTypeID As Integer) As Boolean
        objDB.sqlExecute("UPDATE VoucherDetail SET Deleted =1 WHERE VoucherTypeID=" & VoucherTypeID, objCnn)
    End Function

    ''' <summary>
    ''' Sets Activated only. UpdateDate is not touched, unlike ActivatePromotion.
    ''' </summary>
    Public Shared Function ActivateVoucher(ByVal objCnn As MySqlConnection, ByVal objDB As CDBUtil, ByVal VoucherTypeID As Integer, ByVal Activated As Integer) As Boolean
        objDB.sqlExecute("UPDATE VoucherDetail SET Activated=" & Activated & " WHERE VoucherTypeID=" & VoucherTypeID, objCnn)
    End Function

    ''' <summary>
    ''' Rewrites the editable voucher fields and stamps UpdateBy and UpdateDate. An empty ExpireDate
    ''' clears the stored expiry to NULL, which makes the voucher never-expiring in the listings
    ''' above.
    ''' </summary>
    Public Shared Function UpdateVoucher(ByVal objCnn As MySqlConnection, ByVal objDB As CDBUtil, ByVal VoucherTypeID As Integer, ByVal VoucherTypeName As String, ByVal VoucherHeader As String, ByVal SoldVoucher As Integer, ByVal ExpireDate As String, ByVal StaffID As Integer, ByVal ReuseCoupon As Integer, ByVal Activated As Integer, ByVal TypeID As Integer, ByVal VoucherHeaderLength As Integer) As Boolean
        Dim sqlStr As String = "UPDATE VoucherDetail SET VoucherTypeName='" & VoucherTypeName.Replace("'", "''") & "',VoucherHeader='" & Replace(VoucherHeader, "'", "''") & "',SoldVoucher=" & SoldVoucher
        If ExpireDate = "" Then
            sqlStr = sqlStr & ",ExpireDate=NULL"
        Else
            Dim validToDate() As String = ExpireDate.Split("/")
            Dim dtToDate As New Date(validToDate(2), validToDate(1), validToDate(0))
            sqlStr = sqlStr & ",ExpireDate=" & DbUtils.FormatDate(dtToDate)
        End If
        sqlStr = sqlStr & ",UpdateBy=" & StaffID & ",UpdateDate=" & DbUtils.FormatDateTime(Now) & ",ReuseCoupon=" & ReuseCoupon & ",Activated=" & Activated & ",VoucherHeaderLength=" & VoucherHeaderLength
        sqlStr = sqlStr & " WHERE VoucherTypeID=" & VoucherTypeID
        objDB.sqlExecute(sqlStr, objCnn)
    End Function

    ''' <summary>
    ''' Lists non-deleted members of one member group.
    ''' </summary>
    Public Shared Function ListMemberApplyToShop(ByVal objCnn As MySqlConnection, ByVal objDB As CDBUtil, ByVal MemberGroupId As Integer) As DataTable
        Dim sqlStr As String = "Select a.MemberId,a.MemberCode,a.MemberFirstName,a.MemberLastName from Members a,MemberGroup b Where a.MemberGroupID=b.MemberGroupID And a.Deleted=0 And b.MemberGroupID=" & MemberGroupId
        Return objDB.List(sqlStr, objCnn)
    End Function
    ''' <summary>
    ''' Lists non-deleted staff of one role.
    ''' </summary>
    Public Shared Function ListStaffApplyToShop(ByVal objCnn As MySqlConnection, ByVal objDB As CDBUtil, ByVal StaffRoleID As Integer) As DataTable
        Dim sqlStr As String = "Select b.StaffID,b.StaffCode,b.StaffFirstName,b.StaffLastName From StaffRole a, Staffs b Where a.StaffRoleID=b.StaffRoleID And b.Deleted=0 And a.StaffRoleID=" & StaffRoleID
        Return objDB.List(sqlStr, objCnn)
    End Function

    Public Shared Function ListStaffRole(ByVal objCnn As MySqlConnection, ByVal objDB As CDBUtil) As DataTable
        Return objDB.List("Select * From StaffRole Where Deleted=0", objCnn)
    End Function

    Public Shared Function ListMemberGroup(ByVal objCnn As MySqlConnection, ByVal objDB As CDBUtil) As DataTable
        Return objDB.List("Select * From MemberGroup Where Deleted=0", objCnn)
    End Function
#End Region
#End Region

#Region "Button Discount"
    ''' <summary>
    ''' Unlike GetMaxPriceGroupID, this returns the next free ID: the maximum plus one, or 1 for an
    ''' empty table.
    ''' </summary>
    Public Shared Function GetMaxDiscountButton(ByVal objCnn As MySqlConnection, ByVal objDB As CDBUtil) As Integer
        Dim tb As New DataTable
        tb = objDB.List("Select max(id)as MaxID From discountbutton", objCnn)
        If IsDBNull(tb.Rows(0).Item("MaxID")) Then
            Return 1
        Else
            Return tb.Rows(0).Item("MaxID") + 1
        End If
    End Function

    ''' <summary>
    ''' Moves a button up or down in a list whose orders are kept as even numbers 2, 4, 6 and so on.
    ''' A move shifts the item by 3 so it lands on an odd value between its neighbours, and the
    ''' whole table is then renumbered by sorted order. Example: orders 2, 4 and 6, moving the
    ''' button at 6 "Up", gives 3; sorting yields 2, 3, 4, and renumbering makes the moved button
    ''' second. Only "DiscountButton" is recognised. For any other name both field names stay
    ''' Nothing, which VB compares as equal to "", so nothing runs and True is returned.
    ''' </summary>
    Public Shared Function OrderingButton(ByVal TableName As String, ByVal IDValue As Integer, ByVal ItemAction As String, ByVal objCnn As MySqlConnection, ByVal objDB As CDBUtil) As Boolean
        Dim FieldIDName As String
        Dim FieldOrderName As String
        If TableName = "DiscountButton" Then : FieldOrderName = "ButtonOrder" : FieldIDName = "ID"
        End If
        If FieldOrderName <> "" And FieldIDName <> "" Then
            Dim tb, GetTBOrder As DataTable
            Dim NewOrder As Integer
            tb = objDB.List("SELECT " & FieldOrderName & " FROM " & TableName & " WHERE " & FieldIDName & "=" & IDValue.ToString, objCnn)
            Dim MaxOrder As DataTable = objDB.List("SELECT MAX(" & FieldOrderName & ") AS MaxOrder FROM " & TableName, objCnn)
            If ItemAction = "Up" Then
                NewOrder = tb.Rows(0).Item(FieldOrderName) - 3
            ElseIf ItemAction = "Down" Then
                NewOrder = tb.Rows(0).Item(FieldOrderName) + 3
            Else
                ' Any action other than "Up" or "Down" keeps the current order, but the table is
                ' still renumbered, which closes gaps.
                NewOrder = tb.Rows(0).Item(FieldOrderName)
            End If
            If Not NewOrder = -1 Or NewOrder < (MaxOrder.Rows(0).Item("MaxOrder") + 3) Then
                Dim sqlStr As String = "UPDATE " & TableName & " SET " & FieldOrderName & "=" & NewOrder.ToString & " WHERE " & FieldIDName & "=" & IDValue.ToString
                objDB.sqlExecute(sqlStr, objCnn)
                GetTBOrder = objDB.List("SELECT " & FieldOrderName & "," & FieldIDName & " FROM " & TableName & " Order By " & FieldOrderName, objCnn)
                ' Renumbering restarts at 2 and steps by 2, so every order stays even and later
                ' moves by 3 always land strictly between neighbours.
                Dim k As Integer = 2
                For t = 0 To GetTBOrder.Rows.Count - 1
                    sqlStr = "UPDATE " & TableName & " SET " & FieldOrderName & "=" & k.ToString & " WHERE " & FieldIDName & "=" & GetTBOrder.Rows(t).Item(FieldIDName).ToString
                    objDB.sqlExecute(sqlStr, objCnn)
                    k = k + 2
                Next
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Renumbers every row of the known table to 2, 4, 6 and so on in its current order, without
    ''' moving anything. As in OrderingButton, an unrecognised table name does nothing and still
    ''' returns True.
    ''' </summary>
    Public Shared Function ReOrderingButton(ByVal TableName As String, ByVal objCnn As MySqlConnection, ByVal objDB As CDBUtil) As Boolean
        Dim FieldIDName As String
        Dim FieldOrderName As String
        If TableName = "DiscountButton" Then : FieldOrderName = "ButtonOrder" : FieldIDName = "ID"
        End If
        If FieldOrderName <> "" And FieldIDName <> "" Then
            Dim GetTBOrder As DataTable
            GetTBOrder = objDB.List("SELECT " & FieldOrderName & "," & FieldIDName & " FROM " & TableName & " Order By " & FieldOrderName, objCnn)
            Dim NewOrder As Integer = 2
            For t = 0 To GetTBOrder.Rows.Count - 1
                Dim sqlStr As String = "UPDATE " & TableName & " SET " & FieldOrderName & "=" & NewOrder.ToString & " WHERE " & FieldIDName & "=" & GetTBOrder.Rows(t).Item(FieldIDName).ToString
                objDB.sqlExecute(sqlStr, objCnn)
                NewOrder = NewOrder + 2
            Next
        End If
        Return True
    End Function

    ''' <summary>
    ''' Hard delete. The remaining buttons keep their orders, leaving a gap until a renumbering
    ''' runs.
    ''' </summary>
    Public Shared Function DelDiscountButton(ByVal DelID As Integer, ByVal objCnn As MySqlConnection, ByVal objDB As CDBUtil) As Boolean
        Dim sqlStr As String = "DELETE FROM DiscountButton WHERE ID=" & DelID.ToString
        objDB.sqlExecute(sqlStr, objCnn)
        Return True
    End Function

    ''' <summary>
    ''' Lists usable vouchers of one type: non-deleted and activated, with either no expiry or an
    ''' expiry of today or later.
    ''' </summary>
    Public Shared Function GetVoucherDetail(ByVal objCnn As MySqlConnection, ByVal objDB As CDBUtil, ByVal TypeID As Integer) As DataTable
        Dim sqlstr As String = ""
        sqlstr = "Select *,concat(VoucherHeader,':',VoucherTypeName) As VHName from Voucherdetail Where Deleted=0 And Activated=1 And TypeID=" & TypeID & " And ExpireDate Is NULL"
        sqlstr = sqlstr & " Union"
        sqlstr = sqlstr & " Select *,concat(VoucherHeader,':',VoucherTypeName) As VHName from Voucherdetail Where Deleted=0 And Activated=1 And TypeID=" & TypeID & " And ExpireDate>=" & DbUtils.FormatDate(Now)
        Return objDB.List(sqlstr, objCnn)
    End Function

    ''' <summary>
    ''' Adds a button and returns "Success" or a message explaining the refusal. The new ID is the
    ''' maximum plus one, or 1 when the table is empty or its maximum is not positive. The new order
    ''' is the maximum order plus two, or 2, so the button goes at the end while keeping the even
    ''' spacing OrderingButton relies on. Type 3 (member) and type 4 (staff) store ItemValue as
    ''' MemberStaffCode, type 5 (coupon) and type 6 (voucher) store ItemValue as CouponTypeName and
    ''' ItemText as CouponHeader, and types 1 and 2 store a numeric Discount. Any other TypeID
    ''' returns "No Data" without writing.
    ''' </summary>
    Public Shared Function AddDiscountButton(ByVal objCnn As MySqlConnection, ByVal objDB As CDBUtil, ByVal TypeID As Integer, ByVal ItemValue As String, ByVal ItemText As String, ByVal ButtonName As String) As String
        'Get MaxID
        Dim tb As DataTable = objDB.List("SELECT MAX(ID) AS MaxID FROM DiscountButton", objCnn)
        Dim MaxID, MaxOrder As Integer
        If IsDBNull(tb.Rows(0).Item("MaxID")) Then
            MaxID = 1
        Else
            If tb.Rows(0).Item("MaxID") > 0 Then
                MaxID = (tb.Rows(0).Item("MaxID") + 1)
            Else
                MaxID = 1
            End If
        End If
        'Get Max Order
        Dim tbOrder As DataTable = objDB.List("SELECT MAX(ButtonOrder) AS MaxOrder FROM DiscountButton", objCnn)
        If IsDBNull(tbOrder.Rows(0).Item("MaxOrder")) Then
            MaxOrder = 2
        Else
            If tbOrder.Rows(0).Item("MaxOrder") > 0 Then
                MaxOrder = (tbOrder.Rows(0).Item("MaxOrder") + 2)
            Else
                MaxOrder = 2
            End If
        End If
        'insert new data
        If TypeID = 3 Then
            Dim tbchk As DataTable
            ' The duplicate check matches on the code alone, across buttons of every type and
            ' deleted state. A code already used by a type 4 button therefore also blocks a type 3
            ' button with the same code.
            tbchk = objDB.List("SELECT * From DiscountButton WHERE MemberStaffCode='" & Replace(ItemValue, "'", "''") & "'", objCnn)
            If tbchk.Rows.Count = 0 Then
                objDB.sqlExecute("INSERT INTO DiscountButton (ID,Type,MemberStaffCode,ButtonOrder,ButtonName) values (" & MaxID.ToString & "," & TypeID.ToString & ",'" & Replace(ItemValue, "'", "''") & "'," & MaxOrder.ToString & ",'" & ButtonName.Replace("'", "''") & "')", objCnn)
                Return "Success"
            Else
                Return "Selected member promotion already exists"
            End If
        ElseIf TypeID = 4 Then
            Dim tbchk As DataTable
            tbchk = objDB.List("SELECT * From DiscountButton WHERE MemberStaffCode='" & Replace(ItemValue, "'", "''") & "'", objCnn)
            If tbchk.Rows.Count = 0 Then
                objDB.sqlExecute("INSERT INTO DiscountButton (ID,Type,MemberStaffCode,ButtonOrder,ButtonName) values (" & MaxID.ToString & "," & TypeID.ToString & ",'" & Replace(ItemValue, "'", "''") & "'," & MaxOrder.ToString & ",'" & ButtonName.Replace("'", "''") & "')", objCnn)
                Return "Success"
            Else
                Return "Selected staff promotion already exists"
            End If
        ElseIf TypeID = 5 Then
            Dim tbchk As DataTable
            ' As with member and staff codes, the name check covers every button type, so coupon
            ' and voucher buttons cannot share a CouponTypeName.
            tbchk = objDB.List("SELECT * From DiscountButton WHERE CouponTypeName='" & Replace(ItemValue, "'", "''") & "'", objCnn)
            If tbchk.Rows.Count = 0 Then
                objDB.sqlExecute("INSERT INTO DiscountButton (ID,Type,CouponTypeName,CouponHeader,ButtonOrder,ButtonName) values (" & MaxID.ToString & "," & TypeID.ToString & ",'" & Replace(ItemValue, "'", "''") & "','" & Replace(ItemText, "'", "''") & "'," & MaxOrder.ToString & ",'" & ButtonName.Replace("'", "''") & "')", objCnn)
                Return "Success"
            Else
                Return "Selected coupon promotion already exists"
            End If
        ElseIf TypeID = 6 Then
            Dim tbchk As DataTable
            tbchk = objDB.List("SELECT * From DiscountButton WHERE CouponTypeName='" & Replace(ItemValue, "'", "''") & "'", objCnn)
            If tbchk.Rows.Count = 0 Then
                objDB.sqlExecute("INSERT INTO DiscountButton (ID,Type,CouponTypeName,CouponHeader,ButtonOrder,ButtonName) values (" & MaxID.ToString & "," & TypeID.ToString & ",'" & Replace(ItemValue, "'", "''") & "','" & Replace(ItemText, "'", "''") & "'," & MaxOrder.ToString & ",'" & ButtonName.Replace("'", "''") & "')", objCnn)
                Return "Success"
            Else
                Return "Selected voucher promotion already exists"
            End If
        ElseIf TypeID = 1 Or TypeID = 2 Then
            If IsNumeric(ItemValue) Then
                ' Type 1 values must be above 0 and at most 100: "0" is refused, while "100" and
                ' "12.5" are accepted. Type 2 accepts any numeric value.
                If TypeID = 1 And (CDbl(ItemValue) > 100 Or CDbl(ItemValue) <= 0) Then
                    Return "Percent discount value must be the number between 0 and 100"
                Else
                    ' ItemValue is placed into the SQL unquoted as a number, after the IsNumeric
                    ' test above.
                    objDB.sqlExecute("INSERT INTO DiscountButton (ID,Type,Discount,ButtonOrder,ButtonName) values (" & MaxID.ToString & "," & TypeID.ToString & "," & ItemValue & "," & MaxOrder.ToString & ",'" & ButtonName.Replace("'", "''") & "')", objCnn)
                    Return "Success"
                End If
            Else
                Return "Discount value must be numeric number"
            End If
        Else
            Return "No Data"
        End If
    End Function

    ''' <summary>
    ''' Builds the display name from Type: 1 and 2 use the button name, 3 and 4 the member or staff
    ''' code, and 5 and 6 the coupon or voucher name. Any other Type yields NULL, and buttons are
    ''' listed in ButtonOrder.
    ''' </summary>
    Public Shared Function DiscountButton(ByVal objCnn As MySqlConnection, ByVal objDB As CDBUtil) As DataTable
        Dim sqlStr As String = "SELECT ID, CASE Type  WHEN 1 THEN CONCAT('Discount:', ButtonName)  WHEN 2 THEN CONCAT('Discount:', ButtonName)  WHEN 3 THEN CONCAT('Member: ', MemberStaffCode)  WHEN 4 THEN CONCAT('Staff: ',MemberStaffCode)  WHEN 5 THEN CONCAT('Coupon: ',CouponTypeName)  WHEN 6 THEN CONCAT('Voucher: ',CouponTypeName)  END AS DiscountName FROM discountbutton WHERE deleted=0 ORDER BY ButtonOrder"
        Return objDB.List(sqlStr, objCnn)
    End Function
#End Region

#Region "Search BarcodeInExcel, ProductSubclassCodeInExcel, ProductModelCodeInExcel, ProductCodeInExcel and ProductNameInExcel for report"

    ''' <summary>
    ''' Drops and recreates temp_productbarcode, leaving it empty before barcodes are loaded. It is
    ''' an ordinary table, not a session TEMPORARY one, so every connection sees the same contents
    ''' until the next recreate. It must run before InserBarCodeInTempTable and the barcode queries
    ''' below.
    ''' </summary>
    Public Shared Function CreateTemptable(ByVal objCnn As MySqlConnection, ByVal objDB As CDBUtil) As Boolean
        objDB.sqlExecute("DROP TABLE IF EXISTS temp_productbarcode", objCnn)
        objDB.sqlExecute("Create Table temp_productbarcode(TempCode nvarchar(50));", objCnn)
    End Function

    ''' <summary>
    ''' Same reset for the subclass-code staging table, which also carries an Activate flag per
    ''' code.
    ''' </summary>
    Public Shared Function CreateTemptableProductSubClass(ByVal objCnn As MySqlConnection, ByVal objDB As CDBUtil) As Boolean
        objDB.sqlExecute("DROP TABLE IF EXISTS temp_productsubclass", objCnn)
        objDB.sqlExecute("Create Table temp_productsubclass(TempCode nvarchar(200),Activate Tinyint);", objCnn)
    End Function

    ''' <summary>
    ''' Stages one barcode. On failure the full exception text goes into ResultText and False is
    ''' returned, so one bad row can be reported without stopping the caller's loop.
    ''' </summary>
    Public Shared Function InserBarCodeInTempTable(ByVal objCnn As MySqlConnection, ByVal objDB As CDBUtil, ByVal ProductBarCode As String, ByRef ResultText As String) As Boolean
        Try
            Dim SqlStr As String = "Insert Into temp_productbarcode(TempCode)values('" & Replace(ProductBarCode, "'", "''") & "')"
            objDB.sqlExecute(SqlStr, objCnn)
            Return True
        Catch ex As Exception
            ResultText = ex.ToString
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Stages one subclass code with a flag that is inverted relative to its name: Activate is 0
    ''' when productsubclass already has the code and 1 when it does not. Failures are reported
    ''' through ResultText and False.
    ''' </summary>
    Public Shared Function InSertProductSubClassCodeInTempTable(ByVal objCnn As MySqlConnection, ByVal objDB As CDBUtil, ByVal ProductSubCalssCode As String, ByRef ResultText As String) As Boolean
        Try
            Dim dtPrd As New DataTable
            Dim Activate As Integer
            Dim SqlStr As String
            dtPrd = objDB.List("select * from productsubclass where productsubclasscode='" & Replace(ProductSubCalssCode, "'", "''") & "'", objCnn)
            If dtPrd.Rows.Count > 0 Then
                Activate = 0
            Else
                Activate = 1
            End If
            SqlStr = "insert into temp_productsubclass(TempCode,Activate)values('" & Replace(ProductSubCalssCode, "'", "''") & "'," & Activate & ")"
            objDB.sqlExecute(SqlStr, objCnn)
            Return True
        Catch ex As Exception
            ResultText = ex.ToString
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Filters staged codes by that flag: 2 returns known codes (flag 0), 1 returns unknown codes
    ''' (flag 1) and 0 returns all. Status carries a text marker for unknown codes and is empty for
    ''' known ones.
    ''' </summary>
    Public Shared Function ListProductSubClassCodeInTempTable(ByVal objCnn As MySqlConnection, ByVal objDB As CDBUtil, ByVal Activate As Integer) As DataTable
        Dim sqlStr As String = ""
        Select Case Activate
            Case 2
                sqlStr = "select TempCode,Activate ,case Activate when 1 then 'ไม่มีในระบบ' when 0 then '' end as Status from temp_productsubclass where activate=0"
            Case 1
                sqlStr = "select TempCode,Activate ,case Activate when 1 then 'ไม่มีในระบบ' when 0 then '' end as Status from temp_productsubclass where activate=1"
            Case 0
                sqlStr = "select TempCode,Activate ,case Activate when 1 then 'ไม่มีในระบบ' when 0 then '' end as Status from temp_productsubclass"
        End Select
        Return objDB.List(sqlStr, objCnn)
    End Function

    ''' <summary>
    ''' Maps staged barcodes to the distinct subclass codes of their products. Barcodes with no
    ''' product drop out because of the inner joins.
    ''' </summary>
    Public Shared Function GetProductSubClassCodeByProductBarcode(ByVal objCnn As MySqlConnection, ByVal objDB As CDBUtil) As DataTable
        Dim SqlStr As String = "select distinct p.productsubclasscode from temp_productbarcode tp, productbarcode pb,products p where tp.TempCode=pb.productbarcode and pb.productid=p.productid"
        Return objDB.List(SqlStr, objCnn)
    End Function

    ''' <summary>
    ''' The left join keeps every staged barcode and leaves productid NULL when the barcode is
    ''' unknown. Display 0 returns all barcodes with a status, 1 only unknown ones and 2 only known
    ''' ones; any other value returns an empty two-column table. ResultText is set to 1 when an
    ''' unknown barcode is seen in modes 0 and 1, and to 0 when a known barcode is seen in mode 2.
    ''' Otherwise it keeps the value passed in. A barcode that matches several productbarcode rows
    ''' appears once per match.
    ''' </summary>
    Public Shared Function ListProductBarCodeNotInSystem(ByVal objCnn As MySqlConnection, ByVal objDB As CDBUtil, ByRef ResultText As Integer, ByVal Display As Integer) As DataTable
        Dim dtTemp As New DataTable
        Dim dtDis As New DataTable
        Dim rowTemp As DataRow
        Dim SqlStr As String = "select tp.TempCode, pb.productid from  temp_productbarcode tp " & " left join  productbarcode pb on tp.TempCode=pb.productbarcode"
        dtTemp = objDB.List(SqlStr, objCnn)
        dtDis.Columns.Add("TempCode")
        dtDis.Columns.Add("Status")
        Select Case Display
            Case 0
                If dtTemp.Rows.Count > 0 Then
                    For i = 0 To dtTemp.Rows.Count - 1
                        rowTemp = dtDis.NewRow
                        If IsDBNull(dtTemp.Rows(i)("Productid")) Then
                            rowTemp("TempCode") = dtTemp.Rows(i)("TempCode")
                            rowTemp("Status") = "ไม่มีในระบบ"
                            ResultText = 1
                        Else
                            rowTemp("TempCode") = dtTemp.Rows(i)("TempCode")
                            rowTemp("Status") = ""
                        End If
                        dtDis.Rows.Add(rowTemp)
                    Next
                End If
            Case 1
                If dtTemp.Rows.Count > 0 Then
                    For i = 0 To dtTemp.Rows.Count - 1
                        If IsDBNull(dtTemp.Rows(i)("Productid")) Then
                            rowTemp = dtDis.NewRow
                            rowTemp("TempCode") = dtTemp.Rows(i)("TempCode")
                            rowTemp("Status") = "ไม่มีในระบบ"
                            ResultText = 1
                            dtDis.Rows.Add(rowTemp)
                        End If
                    Next
                End If
            Case 2
                If dtTemp.Rows.Count > 0 Then
                    For i = 0 To dtTemp.Rows.Count - 1
                        If Not IsDBNull(dtTemp.Rows(i)("Productid")) Then
                            rowTemp = dtDis.NewRow
                            rowTemp("TempCode") = dtTemp.Rows(i)("TempCode")
                            rowTemp("Status") = ""
                            ResultText = 0
                            dtDis.Rows.Add(rowTemp)
                        End If
                    Next
                End If
        End Select
        Return dtDis
    End Function

#End Region

End Class
