' Promotions, their lists, discount rules and levels.
Public Class PromotionTests
    Inherits DbTest

    <Fact>
    Public Sub KeepPromotion()
        ' The name holds a single quote that must survive the round trip, and the dates are
        ' day-first text, so 05/01/2026 must come back as 5 January 2026, not 1 May.
        Assert.True(ClsPromotion.InsertPromotion(Cnn, DB, "Sale 'A'", "05/01/2026", "31/12/2099", "09:30", "18:00", "1,3", "15", 0, 1, 0, 7, 1))
        Dim id = ClsPromotion.GetMaxPriceGroupID(Cnn, DB)
        Dim row = ClsPromotion.GetPromotionPriceGroupForEdit(Cnn, DB, id).Rows(0)
        Assert.Equal("Sale 'A'", CStr(row("PromotionPriceName")))
        Assert.Equal(New Date(2026, 1, 5), row("PriceFromDate"))
        Assert.Equal(New Date(2099, 12, 31), row("PriceToDate"))
        ' The from-time is read back through CDate and formatted as hours and minutes, so 09:30
        ' stays 09:30.
        Assert.Equal("09:30", CDate(row("PriceFromTime")).ToString("HH:mm"))
        Assert.Equal("1,3", CStr(row("WeeklyString")))

        ' Blank strings in the update clear stored values: the from-date falls back to today,
        ' while the to-date, from-time and weekly string become NULL.
        ClsPromotion.UpdatePromotion(Cnn, DB, id, "Sale B", "", "", "", "", "", "", 1, 0, 0, 8)
        row = ClsPromotion.GetPromotionPriceGroupForEdit(Cnn, DB, id).Rows(0)
        Assert.Equal("Sale B", CStr(row("PromotionPriceName")))
        Assert.Equal(Today, row("PriceFromDate"))
        Assert.True(IsDBNull(row("PriceToDate")) And IsDBNull(row("PriceFromTime")) And IsDBNull(row("WeeklyString")))
        ' The update's first numeric argument sets Activated, which turns the promotion inserted
        ' with 0 into 1.
        Assert.Equal(1, row("Activated"))

        ClsPromotion.ActivatePromotion(Cnn, DB, id, 0)
        Assert.Equal(0, ClsPromotion.GetPromotionPriceGroupForEdit(Cnn, DB, id).Rows(0)("Activated"))
        ClsPromotion.DeletePromotion(Cnn, DB, id)
        ' After DeletePromotion the edit query finds no row for the id.
        Assert.Empty(ClsPromotion.GetPromotionPriceGroupForEdit(Cnn, DB, id).Rows)
    End Sub

    <Fact>
    Public Sub InsertPromotion_DateRules()
        ' 31/02/2026 is not a real date and 2026-01-05 is not day-first text; both inserts return
        ' False and, as the next assert checks, write no row.
        Assert.False(ClsPromotion.InsertPromotion(Cnn, DB, "Bad", "31/02/2026", "", "", "", "", "", 1, 0, 0, 7, 0))
        Assert.False(ClsPromotion.InsertPromotion(Cnn, DB, "Bad", "2026-01-05", "", "", "", "", "", 1, 0, 0, 7, 0))
        Assert.Empty(Sql("SELECT * FROM promotionpricegroup").Rows)

        Dim id = NewPromotion("No dates", "", 1)
        ' With both dates blank, the from-date defaults to today.
        Assert.Equal(Today, ClsPromotion.GetPromotionPriceGroupForEdit(Cnn, DB, id).Rows(0)("PriceFromDate"))
    End Sub

    <Fact>
    Public Sub InsertedPromotionIsListed()
        NewPromotion("Listed", Day(10), 1)
        ' Status -1 lists every promotion; an activated one carries the Thai press-to-disallow
        ' text in Active and "0" in ActivePermission.
        Dim row = ClsPromotion.GetPromotionPriceGroup(Cnn, DB, -1).Rows(0)
        Assert.Equal("Listed", CStr(row("PromotionPriceName")))
        Assert.Equal("กดเพื่อไม่อนุญาต", CStr(row("Active")))
        Assert.Equal("0", CStr(row("ActivePermission")))
    End Sub

    <Fact>
    Public Sub GetPromotionPriceGroup_ByStatus()
        ' Four promotions cover each status: active and ending in ten days, inactive, ended
        ' yesterday, and open-ended with no to-date.
        Dim active = NewPromotion("Active", Day(10), 1)
        NewPromotion("Inactive", Day(10), 0)
        NewPromotion("Expired", Day(-1), 1)
        NewPromotion("Open", "", 1)
        Using tr = Cnn.BeginTransaction()
            ' A level is added under the active promotion, yet the lists below still show only the
            ' four main promotions, in insert order.
            ClsPromotion.InsertPromotionLevel(Cnn, DB, tr, active, "Level", 1, 2, 5, 0, 0, 0, 0, 1, 0, 7)
            tr.Commit()
        End Using
        Assert.Equal("Active,Inactive,Expired,Open", Col(ClsPromotion.GetPromotionPriceGroup(Cnn, DB, -1), "PromotionPriceName"))
        ' Status 1 keeps activated promotions whose to-date is empty or not yet past, status 2 the
        ' deactivated ones, and status 3 the expired ones.
        Assert.Equal("Active,Open", Col(ClsPromotion.GetPromotionPriceGroup(Cnn, DB, 1), "PromotionPriceName"))
        Assert.Equal("Inactive", Col(ClsPromotion.GetPromotionPriceGroup(Cnn, DB, 2), "PromotionPriceName"))
        Assert.Equal("Expired", Col(ClsPromotion.GetPromotionPriceGroup(Cnn, DB, 3), "PromotionPriceName"))
    End Sub

    <Fact>
    Public Sub DiscountRuleAndLinkInTransaction()
        Dim id = NewPromotion("Rule", "", 1)
        Using tr = Cnn.BeginTransaction()
            ' The rule and the link are written in one transaction and checked after the commit;
            ' the row then reads TypeID 2, PercentDiscount 10, OverPrice 500, ProductAmount 3 and
            ' PriceType 4.
            ClsPromotion.UpdatePromotionPriceGroup(Cnn, DB, tr, id, 2, 10, 0, 500, 8, 1, 1, 2, 0, 3, 0, 1, 4)
            ClsPromotion.SetPromotionLink(Cnn, DB, tr, id, 99)
            tr.Commit()
        End Using
        Dim row = ClsPromotion.GetPromotionPriceGroupForEdit(Cnn, DB, id).Rows(0)
        Assert.Equal({2, 10, 500, 3, 4}, {row("TypeID"), row("PercentDiscount"), row("OverPrice"), row("ProductAmount"), row("PriceType")})
        Assert.Equal("99", Col(Sql("SELECT LinkID FROM promotionlink WHERE PriceGroupID=@p0", id), "LinkID"))

        Using tr = Cnn.BeginTransaction()
            ' This call leaves out the last argument, and the row afterwards shows TypeID 3 and
            ' PercentDiscount 20 while PriceType still reads 4.
            ClsPromotion.UpdatePromotionPriceGroup(Cnn, DB, tr, id, 3, 20, 0, 0, 8, 1, 0, 0, 0, 0, 0, 0)
            tr.Commit()
        End Using
        row = ClsPromotion.GetPromotionPriceGroupForEdit(Cnn, DB, id).Rows(0)
        Assert.Equal({3, 20, 4}, {row("TypeID"), row("PercentDiscount"), row("PriceType")})
    End Sub

    <Fact>
    Public Sub LevelTakesOverShops()
        Dim id = NewPromotion("Main", "", 1)
        ' Shops 5 and 6 are linked to the main promotion before any level exists.
        Sql("INSERT INTO promotionshoplink(PriceGroupID,ShopID) VALUES(@p0,5),(@p0,6)", id)
        Using tr = Cnn.BeginTransaction()
            ' Creating the level copies the main promotion's shop links 5 and 6 onto the level's
            ' own SubPriceGroupID, as the query below shows.
            ClsPromotion.InsertPromotionLevel(Cnn, DB, tr, id, "Level 1", 1, 5, 10, 0, 0, 1, 1, 1, 0, 7)
            tr.Commit()
        End Using
        Dim levels = ClsPromotion.GetPromotionLevels(Cnn, DB, id, -1)
        Assert.Equal("Level 1", Col(levels, "PromotionPriceName"))
        Dim subId = levels.Rows(0)("SubPriceGroupID")
        Assert.Equal("5,6", Col(Sql("SELECT ShopID FROM promotionshoplink WHERE PriceGroupID=@p0 ORDER BY ShopID", subId), "ShopID"))

        Using tr = Cnn.BeginTransaction()
            ' The level id comes from GetMaxPromotionLevelID; after the update the level drops out
            ' of status 1 and appears under status 0 as Level 1b ending at 9.
            ClsPromotion.UpdatePromotionLevel(Cnn, DB, tr, subId, ClsPromotion.GetMaxPromotionLevelID(Cnn, DB), "Level 1b", 2, 9, 15, 0, 0, 1, 0, 0, 0, 7)
            tr.Commit()
        End Using
        Assert.Empty(ClsPromotion.GetPromotionLevels(Cnn, DB, id, 1).Rows)
        levels = ClsPromotion.GetPromotionLevels(Cnn, DB, id, 0)
        Assert.Equal("Level 1b", Col(levels, "PromotionPriceName"))
        Assert.Equal("9", Col(levels, "PromotionLevelEnd"))
    End Sub
End Class
