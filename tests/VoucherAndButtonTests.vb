' Vouchers and coupons, and the till's discount buttons.
Public Class VoucherAndButtonTests
    Inherits DbTest

    <Fact>
    Public Sub KeepVoucher()
        ClsPromotion.InsertVoucher(Cnn, DB, "Gift", "GV", 100, Day(30), 7, 1, 0, 1, 6)
        ' After truncation the first voucher has id 1; updating it with a blank expiry clears
        ' ExpireDate to NULL.
        ClsPromotion.UpdateVoucher(Cnn, DB, 1, "Gift 2", "GV2", 50, "", 7, 2, 1, 1, 8)
        Dim row = ClsPromotion.GetVoucherCoupon(Cnn, DB, 1, 1).Rows(0)
        ' VHName is the code and the name joined by a colon.
        Assert.Equal("GV2:Gift 2", CStr(row("VHName")))
        Assert.Equal("กดเพื่อไม่อนุญาต", CStr(row("Permission")))
        Assert.True(IsDBNull(row("ExpireDate")))
        Assert.Equal("GV2:Gift 2", Col(ClsPromotion.GetVoucherDetail(Cnn, DB, 1), "VHName"))

        ' Once deactivated, the voucher is no longer returned by GetVoucherDetail; once deleted,
        ' it is gone from GetVoucherCoupon as well.
        ClsPromotion.ActivateVoucher(Cnn, DB, 1, 0)
        Assert.Empty(ClsPromotion.GetVoucherDetail(Cnn, DB, 1).Rows)
        ClsPromotion.DeleteVoucher(Cnn, DB, 1)
        Assert.Empty(ClsPromotion.GetVoucherCoupon(Cnn, DB, 1, 1).Rows)
    End Sub

    <Fact>
    Public Sub GetVoucherCoupon_ByStatus()
        ' Four vouchers cover the cases: ended yesterday, inactive, active for five more days, and
        ' with no expiry.
        ClsPromotion.InsertVoucher(Cnn, DB, "Expired", "E", 1, Day(-1), 7, 2, 1, 1, 4)
        ClsPromotion.InsertVoucher(Cnn, DB, "Inactive", "I", 1, Day(5), 7, 1, 0, 1, 4)
        ClsPromotion.InsertVoucher(Cnn, DB, "Active", "A", 1, Day(5), 7, 2, 1, 1, 4)
        ClsPromotion.InsertVoucher(Cnn, DB, "Forever", "F", 1, "", 7, 2, 1, 1, 4)
        Dim result As String = ""
        ' Status 0 returns the expired voucher and the one with no expiry, status 1 the inactive
        ' one, and status 2 the active ones, again including the one with no expiry.
        Assert.Equal("Expired,Forever", Col(ClsPromotion.GetVoucherCoupon(Cnn, DB, 1, 0, result), "VoucherTypeName"))
        Assert.Equal("Inactive", Col(ClsPromotion.GetVoucherCoupon(Cnn, DB, 1, 1, result), "VoucherTypeName"))
        Assert.Equal("Active,Forever", Col(ClsPromotion.GetVoucherCoupon(Cnn, DB, 1, 2, result), "VoucherTypeName"))
        ' The last-receipt variant returns the same as GetVoucherCoupon for status 2, but nothing
        ' for status 1.
        Assert.Equal("Active,Forever", Col(ClsPromotion.GetVoucherCouponLastReciept(Cnn, DB, 1, 2, result), "VoucherTypeName"))
        Assert.Empty(ClsPromotion.GetVoucherCouponLastReciept(Cnn, DB, 1, 1, result).Rows)
    End Sub

    <Fact>
    Public Sub DiscountButtons()
        ' Types 1 and 2 caption the button Discount: with the last argument, types 3 and 4 show
        ' Member: or Staff: with the code, and types 5 and 6 show Coupon: or Voucher: with the
        ' value.
        Assert.Equal("Success", ClsPromotion.AddDiscountButton(Cnn, DB, 1, "10", "", "Ten"))
        Assert.Equal("Success", ClsPromotion.AddDiscountButton(Cnn, DB, 2, "50", "", "Fifty"))
        Assert.Equal("Success", ClsPromotion.AddDiscountButton(Cnn, DB, 3, "M001", "", ""))
        Assert.Equal("Success", ClsPromotion.AddDiscountButton(Cnn, DB, 4, "S001", "", ""))
        Assert.Equal("Success", ClsPromotion.AddDiscountButton(Cnn, DB, 5, "Gift", "GV", ""))
        Assert.Equal("Success", ClsPromotion.AddDiscountButton(Cnn, DB, 6, "Cash", "CV", ""))
        Assert.Equal("Discount:Ten,Discount:Fifty,Member: M001,Staff: S001,Coupon: Gift,Voucher: Cash", Col(ClsPromotion.DiscountButton(Cnn, DB), "DiscountName"))
        ' With six buttons holding ids 1 to 6, GetMaxDiscountButton returns 7.
        Assert.Equal(7, ClsPromotion.GetMaxDiscountButton(Cnn, DB))
        ' DelDiscountButton takes the id before the connection, unlike the other calls.
        ClsPromotion.DelDiscountButton(1, Cnn, DB)
        Assert.Equal("2,3,4,5,6", Col(ClsPromotion.DiscountButton(Cnn, DB), "ID"))
    End Sub

    <Fact>
    Public Sub AddDiscountButton_Checks()
        ' Type 1 rejects both 101 and 0, type 2 needs a number, and unknown type 9 gives "No
        ' Data"; the Empty assert confirms that none of these adds a button.
        Assert.Equal("Percent discount value must be the number between 0 and 100", ClsPromotion.AddDiscountButton(Cnn, DB, 1, "101", "", "x"))
        Assert.Equal("Percent discount value must be the number between 0 and 100", ClsPromotion.AddDiscountButton(Cnn, DB, 1, "0", "", "x"))
        Assert.Equal("Discount value must be numeric number", ClsPromotion.AddDiscountButton(Cnn, DB, 2, "ten", "", "x"))
        Assert.Equal("No Data", ClsPromotion.AddDiscountButton(Cnn, DB, 9, "1", "", "x"))
        Assert.Empty(ClsPromotion.DiscountButton(Cnn, DB).Rows)

        Dim duplicates = {
            (3, "M1", "Selected member promotion already exists"),
            (4, "S1", "Selected staff promotion already exists"),
            (5, "C1", "Selected coupon promotion already exists"),
            (6, "V1", "Selected voucher promotion already exists")}
        For Each d In duplicates
            ' For types 3 to 6 a repeated value is refused with that type's own message, so each
            ' type keeps one button, four in all.
            Assert.Equal("Success", ClsPromotion.AddDiscountButton(Cnn, DB, d.Item1, d.Item2, "Header", ""))
            Assert.Equal(d.Item3, ClsPromotion.AddDiscountButton(Cnn, DB, d.Item1, d.Item2, "Header", ""))
        Next
        Assert.Equal(4, ClsPromotion.DiscountButton(Cnn, DB).Rows.Count)
    End Sub

    <Fact>
    Public Sub OrderingButton_MovesAndRenumbers()
        For Each name In {"A", "B", "C"}
            ClsPromotion.AddDiscountButton(Cnn, DB, 2, "5", "", name)
        Next
        ' Moving id 3 Up swaps it with the button above, so A,B,C becomes A,C,B; then moving id 1
        ' Down swaps A with C, giving C,A,B.
        ClsPromotion.OrderingButton("DiscountButton", 3, "Up", Cnn, DB)
        Assert.Equal("Discount:A,Discount:C,Discount:B", Col(ClsPromotion.DiscountButton(Cnn, DB), "DiscountName"))
        ClsPromotion.OrderingButton("DiscountButton", 1, "Down", Cnn, DB)
        Assert.Equal("Discount:C,Discount:A,Discount:B", Col(ClsPromotion.DiscountButton(Cnn, DB), "DiscountName"))

        Sql("UPDATE discountbutton SET ButtonOrder=ButtonOrder*10")
        ' After the orders are scaled tenfold, ReOrderingButton renumbers them in their current
        ' order as 2,4,6, keeping the sequence C,A,B.
        ClsPromotion.ReOrderingButton("DiscountButton", Cnn, DB)
        Assert.Equal("2,4,6", Col(Sql("SELECT ButtonOrder FROM discountbutton ORDER BY ButtonOrder"), "ButtonOrder"))
        Assert.Equal("Discount:C,Discount:A,Discount:B", Col(ClsPromotion.DiscountButton(Cnn, DB), "DiscountName"))
    End Sub
End Class
