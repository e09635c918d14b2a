' A promotion's shops, its product-group discounts, and the member and staff look-ups.
Public Class ShopAndLookupTests
    Inherits DbTest

    ' What the caller's list control hands in: Items(i).Value.
    Private Shared Function Selection(ByVal ParamArray ids() As String) As Object
        ' The result is returned as Object, so any value shaped as Items(i).Value fits;
        ' Selection("2", "4") stands for two chosen shop ids.
        Return New With {.Items = ids.Select(Function(id) New With {.Value = id}).ToList()}
    End Function

    <Fact>
    Public Sub ChooseShops()
        ' ShopTypeID 0 is seeded but not listed, and the other two types come back by
        ' ShopTypeOrdering, so Street (order 1) precedes Mall (order 2).
        Sql("INSERT INTO shoptype(ShopTypeID,ShopTypeName,ShopTypeOrdering) VALUES(0,'None',0),(1,'Mall',2),(2,'Street',1)")
        Sql("INSERT INTO productlevel(ProductLevelID,ProductLevelCode,ProductLevelName,ShopTypeID,IsShop) VALUES(1,'HQ','Head',1,1),(2,'S2','Two',1,1),(3,'S3','Three',2,1),(4,'S4','Four',1,1),(5,'S5','Five',1,1)")
        Assert.Equal("2,1", Col(ClsPromotion.GetShopType(Cnn, DB), "ShopTypeID"))
        Dim id = NewPromotion("Shops", "", 1)
        Using tr = Cnn.BeginTransaction()
            ' A level is created first so the test can check that shop links reach it as well.
            ClsPromotion.InsertPromotionLevel(Cnn, DB, tr, id, "Level", 1, 2, 5, 0, 0, 0, 0, 1, 0, 7)
            tr.Commit()
        End Using
        Dim subId = ClsPromotion.GetPromotionLevels(Cnn, DB, id, -1).Rows(0)("SubPriceGroupID")

        ' With no transaction (Nothing), shops 2 and 4 are linked to the promotion and, as the
        ' second assert shows, to its level too.
        ClsPromotion.ApplyPromoToShop(Cnn, DB, Nothing, Selection("2", "4"), id, 7)
        ' Shop names come back as code:name text, e.g. S2:Two.
        Assert.Equal("S2:Two,S4:Four", Col(ClsPromotion.GetShopList(Cnn, DB, id), "ProductlevelName"))
        Assert.Equal("2,4", Col(Sql("SELECT ShopID FROM promotionshoplink WHERE PriceGroupID=@p0 ORDER BY ShopID", subId), "ShopID"))
        ' GetShop takes a shop type (-1 for any) and a comma list of ids to leave out; level 1
        ' (HQ) does not appear in any of these three results, and S3 appears only when any type is
        ' allowed.
        Assert.Equal("S5:Five", Col(ClsPromotion.GetShop(Cnn, DB, 1, "2,4"), "ProductlevelName"))
        Assert.Equal("S3:Three,S5:Five", Col(ClsPromotion.GetShop(Cnn, DB, -1, "2,4"), "ProductlevelName"))
        Assert.Equal("S2:Two,S4:Four,S5:Five", Col(ClsPromotion.GetShop(Cnn, DB, 1, ""), "ProductlevelName"))

        Dim chosen, notChosen As DataTable
        ' PromoShopLink fills both ByRef tables and returns "Ok": chosen holds the linked shops 2
        ' and 4, notChosen the other type-1 shop S5.
        Assert.Equal("Ok", ClsPromotion.PromoShopLink(Cnn, DB, notChosen, chosen, id, 1))
        Assert.Equal("S2:Two,S4:Four", Col(chosen, "ShopName"))
        Assert.Equal("S5:Five", Col(notChosen, "ShopName"))
    End Sub

    <Fact>
    Public Sub ProductGroupDiscount()
        Dim id = NewPromotion("Groups", "", 1)
        ' The check reads False before any setting exists, True once one with the same codes,
        ' promotion and type 1 is inserted, and False again after it is deleted.
        Assert.False(ClsPromotion.CheckInsertPromotionDiscountProductGroupSetting(Cnn, DB, "C1", "M1", "D1", "SD1", "2026", "S", "SC1", id, 1))
        ClsPromotion.InsertPromotionDiscountProductGroupSetting(Cnn, DB, id, 1, "C1", "M1", "D1", "SD1", "2026", "S", "SC1", 0, 10, 1)
        Assert.True(ClsPromotion.CheckInsertPromotionDiscountProductGroupSetting(Cnn, DB, "C1", "M1", "D1", "SD1", "2026", "S", "SC1", id, 1))
        Dim list = ClsPromotion.GetPromotionDiscountProductGroupSetting(Cnn, DB, id, 1, New DataTable)
        ' For a type 1 setting with percent 10, the Discount text is the Thai discount word, two
        ' spaces and 10%.
        Assert.Equal("ส่วนลด  10%", Col(list, "Discount"))
        ClsPromotion.DeletedPromotionDiscountProductGroupSetting(Cnn, DB, list.Rows(0)("SettingDiscountID"))
        Assert.False(ClsPromotion.CheckInsertPromotionDiscountProductGroupSetting(Cnn, DB, "C1", "M1", "D1", "SD1", "2026", "S", "SC1", id, 1))
    End Sub

    <Fact>
    Public Sub GetPromotionDiscountProductGroupSetting_DiscountText()
        ' Fixing the culture fixes the number format, so 1500 renders as 1,500.00.
        Globalization.CultureInfo.CurrentCulture = Globalization.CultureInfo.InvariantCulture
        Dim id = NewPromotion("Texts", "", 1)
        ClsPromotion.InsertPromotionDiscountProductGroupSetting(Cnn, DB, id, 2, "A", "", "", "", "", "", "", 0, 0, 0)
        ClsPromotion.InsertPromotionDiscountProductGroupSetting(Cnn, DB, id, 2, "B", "", "", "", "", "", "", 1500, 0, 0)
        ' The last three arguments act as amount, percent and kind: kind 0 with 1500 gives a baht
        ' discount, kind 2 with 99 gives a sell-at price, and all zeros show a plain 0.
        ClsPromotion.InsertPromotionDiscountProductGroupSetting(Cnn, DB, id, 2, "C", "", "", "", "", "", "", 99, 0, 2)
        Assert.Equal({"0", "ส่วนลด  1,500.00 บาท", "ขายที่ราคา  99.00 บาท"},
                     ClsPromotion.GetPromotionDiscountProductGroupSetting(Cnn, DB, id, 2, New DataTable).Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Discount"))))
    End Sub

    <Fact>
    Public Sub MemberAndStaffLookups()
        ' Six discount types are seeded, but the list stops at TypeID 5.
        Sql("INSERT INTO promotiondiscounttype(TypeID,TypeName) VALUES(1,'a'),(2,'b'),(3,'c'),(4,'d'),(5,'e'),(6,'f')")
        ' The deleted rows, and the rows in deleted group 2 or deleted role 2, exist to test the
        ' filters below.
        Sql("INSERT INTO membergroup(MemberGroupID,MemberGroupName,Deleted) VALUES(1,'Gold',0),(2,'Old',1)")
        Sql("INSERT INTO staffrole(StaffRoleID,StaffRoleName,Deleted) VALUES(1,'Cashier',0),(2,'Gone',1)")
        Sql("INSERT INTO members(MemberID,MemberCode,MemberGroupID,Deleted) VALUES(1,'M001',1,0),(2,'M002',1,1),(3,'M003',2,0)")
        Sql("INSERT INTO staffs(StaffID,StaffCode,StaffRoleID,Deleted) VALUES(1,'S001',1,0),(2,'S002',1,1),(3,'S003',2,0)")
        Assert.Equal("1,2,3,4,5", Col(ClsPromotion.GetPromotionDiscountType(Cnn, DB), "TypeID"))
        ' Both the group and the role look-ups drop rows marked Deleted=1.
        Assert.Equal("Gold", Col(ClsPromotion.GetMemberGroup(Cnn, DB), "MemberGroupName"))
        Assert.Equal("Gold", Col(ClsPromotion.ListMemberGroup(Cnn, DB), "MemberGroupName"))
        Assert.Equal("Cashier", Col(ClsPromotion.GetStaffRole(Cnn, DB), "StaffRoleName"))
        Assert.Equal("Cashier", Col(ClsPromotion.ListStaffRole(Cnn, DB), "StaffRoleName"))
        ' For group or role 1 only M001 and S001 are listed: M002 and S002 are deleted, and M003
        ' and S003 belong to group or role 2.
        Assert.Equal("M001", Col(ClsPromotion.ListMemberApplyToShop(Cnn, DB, 1), "MemberCode"))
        Assert.Equal("S001", Col(ClsPromotion.ListStaffApplyToShop(Cnn, DB, 1), "StaffCode"))
    End Sub
End Class
