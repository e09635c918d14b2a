' Barcodes and product subclass codes read from an Excel sheet.
Public Class ExcelLookupTests
    Inherits DbTest

    <Fact>
    Public Sub BarcodesNotInSystem()
        Sql("INSERT INTO products(ProductID,ProductSubClassCode) VALUES(1,'SC1')")
        Sql("INSERT INTO productbarcode(ProductBarcode,ProductID) VALUES('111',1)")
        ClsPromotion.CreateTemptable(Cnn, DB)
        ' The second call checks that creating the temp table again does not fail when it already
        ' exists.
        ClsPromotion.CreateTemptable(Cnn, DB)
        Dim text As String = ""
        Assert.True(ClsPromotion.InserBarCodeInTempTable(Cnn, DB, "111", text))
        Assert.True(ClsPromotion.InserBarCodeInTempTable(Cnn, DB, "999", text))

        Dim flag As Integer = 0
        ' The flag is written by the call: mode 0 and mode 1 both leave it 1 here, even when 5
        ' goes in, and mode 2 leaves it 0.
        Dim all = ClsPromotion.ListProductBarCodeNotInSystem(Cnn, DB, flag, 0)
        Assert.Equal("111,999", Col(all, "TempCode"))
        ' Barcode 111 maps to product 1 and gets a blank status, while 999 gets the Thai
        ' not-in-system text.
        Assert.Equal(",ไม่มีในระบบ", Col(all, "Status"))
        Assert.Equal(1, flag)
        flag = 5
        ' Mode 1 keeps only the codes with no matching barcode, and mode 2 keeps only the codes
        ' that match one.
        Assert.Equal("999", Col(ClsPromotion.ListProductBarCodeNotInSystem(Cnn, DB, flag, 1), "TempCode"))
        Assert.Equal(1, flag)
        Assert.Equal("111", Col(ClsPromotion.ListProductBarCodeNotInSystem(Cnn, DB, flag, 2), "TempCode"))
        Assert.Equal(0, flag)
        ' Barcode 111 leads through product 1 to its subclass code SC1.
        Assert.Equal("SC1", Col(ClsPromotion.GetProductSubClassCodeByProductBarcode(Cnn, DB), "productsubclasscode"))
    End Sub

    <Fact>
    Public Sub SubclassCodesNotInSystem()
        Sql("INSERT INTO productsubclass(ProductSubClassCode) VALUES('SC1')")
        ClsPromotion.CreateTemptableProductSubClass(Cnn, DB)
        ' As with barcodes, a repeated create must not fail.
        ClsPromotion.CreateTemptableProductSubClass(Cnn, DB)
        Dim text As String = ""
        Assert.True(ClsPromotion.InSertProductSubClassCodeInTempTable(Cnn, DB, "SC1", text))
        Assert.True(ClsPromotion.InSertProductSubClassCodeInTempTable(Cnn, DB, "SC9", text))
        ' The modes mirror the barcode list: 0 lists every code, 1 lists codes absent from
        ' productsubclass with the Thai not-in-system status, and 2 lists codes that are found.
        Assert.Equal("SC1,SC9", Col(ClsPromotion.ListProductSubClassCodeInTempTable(Cnn, DB, 0), "TempCode"))
        Dim missing = ClsPromotion.ListProductSubClassCodeInTempTable(Cnn, DB, 1)
        Assert.Equal("SC9", Col(missing, "TempCode"))
        Assert.Equal("ไม่มีในระบบ", Col(missing, "Status"))
        Assert.Equal("SC1", Col(ClsPromotion.ListProductSubClassCodeInTempTable(Cnn, DB, 2), "TempCode"))
    End Sub
End Class
