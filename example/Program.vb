' A back office's calls: make a promotion and a discount button, then list them.
Module Program
    Sub Main()
        ' The connection string comes from the CLSPROMOTIONS_DB environment variable when it is
        ' set, otherwise from the built-in default, the same rule DbTest uses.
        Using cnn As New MySqlConnection(If(Environment.GetEnvironmentVariable("CLSPROMOTIONS_DB"),
            "Server=127.0.0.1;Port=3307;Database=clspromotions;Uid=pos;Pwd=pos;SslMode=Disabled"))
            cnn.Open()
            Dim db As New CDBUtil
            ' The end date is day-first dd/MM/yyyy text, one month ahead; the invariant culture
            ' keeps the slashes literal whatever the machine's culture is.
            Dim toDate = Today.AddMonths(1).ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture)
            Console.WriteLine("InsertPromotion: " & ClsPromotion.InsertPromotion(cnn, db, "Example sale", "", toDate, "10:00", "20:00", "", "", 1, 0, 0, 1, 0))
            ' Status 1 lists the activated promotions that have not ended, so the sale just
            ' inserted should be printed here.
            For Each row As DataRow In ClsPromotion.GetPromotionPriceGroup(cnn, db, 1).Rows
                Console.WriteLine("Promotion {0}: {1} until {2:yyyy-MM-dd} [{3}]", row("PriceGroupID"), row("PromotionPriceName"), row("PriceToDate"), row("Active"))
            Next
            Console.WriteLine("AddDiscountButton: " & ClsPromotion.AddDiscountButton(cnn, db, 1, "10", "", "10%"))
            For Each row As DataRow In ClsPromotion.DiscountButton(cnn, db).Rows
                Console.WriteLine("Button {0}: {1}", row("ID"), row("DiscountName"))
            Next
        End Using
    End Sub
End Module
