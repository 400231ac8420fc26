''' <summary>Scanning or typing an item, and the Dravovan GS1 parser.</summary>
Public Class ScanTests

    ''' <summary>
    ''' ASCII 29 is the group separator that ends a variable-length GS1 field.
    ''' </summary>
    Private Const GS As String = ChrW(29)
    ''' <summary>A Dravovan code for herb pherb: batch 24B07, expiry December 2028 (day 00), 20 g, ratio 1.5.</summary>
    Public Shared Function Gs1(Optional ByVal psHerb As String = "H9", Optional ByVal psExpiry As String = "281200") As String
        ' The fixed fields 01 (14 digits) and 17 (YYMMDD) need no separator; 10, 21, 240 and 91 to
        ' 94 vary in length, and each ends with GS except the last.
        Return "0106912345678906" & "17" & psExpiry & "1024B07" & GS & "2100001" & GS & "240" & psHerb & GS & "9120" & GS & "921.5" & GS & "93P01" & GS & "94V1"
    End Function

    <Fact> Public Sub Parser_ReadsEachFieldOfTheLayout()
        Dim o As New GS1Parser.DravovanGs1(Gs1())
        Assert.True(o.IsDravovanGs1Spec)
        ' Day 00 means the last day of the month, so 281200 reads 2028-12-31.
        Assert.Equal({"H9", "24B07", "2028-12-31", "20", "1.5", "00001", "P01", "V1"}, {o.HerbID, o.BatchNo, o.ExpiryDt.ToString("yyyy-MM-dd"), o.Weight.ToString(), o.Ratio.ToString(), o.Sn, o.PackNo, o.LabelVer})
        ' A GS placed after the fixed-length GTIN is still accepted, and the full date 270315 is
        ' read as it stands.
        Assert.Equal(New Date(2027, 3, 15), New GS1Parser.DravovanGs1(Gs1(, "270315").Replace("0617", "06" & GS & "17")).ExpiryDt)
        ' A letter in the 91 weight field fails the spec check.
        Assert.False(New GS1Parser.DravovanGs1(Gs1().Replace("9120", "91x")).IsDravovanGs1Spec)
    End Sub

    ''' <summary>
    ''' The code must begin with 01, and GS1 allows at most 20 characters in a field 10 batch; the
    ''' last case carries 26.
    ''' </summary>
    <Theory>
    <InlineData("no 01 first")>
    <InlineData("0106912345678906")>
    <InlineData("01069123456789X6172812001024B07")>
    <InlineData("{0}" & ChrW(29) & "9399")>
    <InlineData("{0}" & ChrW(29) & "99X")>
    <InlineData("0106912345678906172802301024B07")>
    <InlineData("0106912345678906172812001024B07123456789012345678901")>
    Public Sub Parser_RefusesEveryOtherForm(ByVal psCode As String)
        ' {0} is a whole spec code; the others miss fields, repeat or add one, or hold a bad digit, date or length.
        Assert.False(New GS1Parser.DravovanGs1(String.Format(psCode, Gs1())).IsDravovanGs1Spec)
    End Sub

    <Fact> Public Sub ValidateTheCode_TakesEachCodeForm()
        Dim d = New Visit().Dispenser()
        ' The barcode layout comes from dynamic_barcode and gives each field's position in a
        ' comma-separated code.
        Dim dtLayout As DataTable = Layout()
        ' For a GS1 code the batch gets the pack number appended, while the insert data keeps the
        ' raw fields and writes the date as yyyyMMdd.
        Assert.True(d.validateTheCode(Gs1(), 1, dtLayout))
        Assert.Equal({"H9", "24B07 外包装序号:P01", "2028-12-31", "20", "1.5", "True", "False"}, {d.HerbID, d.BatchNo, d.ExpiryDt.ToString("yyyy-MM-dd"), d.Weight.ToString(), d.Ratio.ToString(), d.BIsGs1Code1.ToString, d.Is1DCode.ToString})
        Assert.Equal({"H9", "24B07", "20281231", "20", "1.5", "00001", "P01", "V1"}, d.get2DBarCodeInsertData(Gs1()).ToArray())

        ' The layout splits the code by commas. The insert data keeps the herb's trailing space,
        ' but HerbID is trimmed.
        Assert.True(d.validateTheCode("H7 ,B1,20270131,6.5,2", 1, dtLayout))
        Assert.Equal({"H7", "B1", "2027-01-31", "6.5", "2", "False"}, {d.HerbID, d.BatchNo, d.ExpiryDt.ToString("yyyy-MM-dd"), d.Weight.ToString(), d.Ratio.ToString(), d.BIsGs1Code1.ToString})
        Assert.Equal({"H7 ", "B1", "20270131", "6.5", "2"}, d.get2DBarCodeInsertData("H7 ,B1,20270131,6.5,2").ToArray())

        ' The digits before the letter form the herb, the rest up to the last four the batch, and
        ' those four are month then year, taken to the month's end: 0228 gives 2028-02-29, a leap
        ' day.
        Assert.True(d.validateTheCode("1234A567890228", 1, dtLayout))
        Assert.Equal({"1234", "A56789", "2028-02-29", "False"}, {d.HerbID, d.BatchNo, d.ExpiryDt.ToString("yyyy-MM-dd"), d.Is1DCode.ToString})
        Assert.Equal({"", "A56789", "20280229", "", "", "", "", ""}, d.get2DBarCodeInsertData("1234A567890228").ToArray())
        Assert.True(d.validateTheCode("12345a67891127", 1, dtLayout))
        Assert.Equal({"12345", "a6789", "2027-11-30"}, {d.HerbID, d.BatchNo, d.ExpiryDt.ToString("yyyy-MM-dd")})
        Assert.Equal({"", "a6789", "20271130", "", "", "", "", ""}, d.get2DBarCodeInsertData("12345a67891127").ToArray())

        ' A code of digits only is taken as a 1D barcode, and Barcode holds the scanned text.
        Assert.True(d.validateTheCode("69012345678901", 1, dtLayout))
        Assert.Equal({"69012345678901", "69012345678901", "True"}, {d.HerbID, d.Barcode, d.Is1DCode.ToString})
        ' After the short code HerbID still holds the earlier value, while Barcode takes the new
        ' one.
        Assert.True(d.validateTheCode("6901234", 1, dtLayout))
        Assert.Equal({"69012345678901", "6901234", "True", "True"}, {d.HerbID, d.Barcode, d.Is1DCode.ToString, d.IsUseScanner.ToString})
        ' With mode 0 the text is taken as a typed herb id, and IsUseScanner turns False.
        Assert.True(d.validateTheCode("H5", 0, dtLayout))
        Assert.Equal({"H5", "False"}, {d.HerbID, d.IsUseScanner.ToString})
    End Sub

    <Fact> Public Sub ValidateTheCode_RefusesWithAMessage_AWrongFieldCountABadGS1CodeAndAnotherHerbUnderMixPatch()
        Dim d = New Visit().Dispenser()
        ' Every refusal opens a message box that Answer closes, so the final count of 3 matches
        ' the three refusals.
        Using oAnswer As New Answer
            ' Three fields fall short of the five the layout expects.
            Assert.False(d.validateTheCode("H7,B1,20270131", 1, Layout()))
            ' Changing field 240 to 241 breaks the spec, so the code is refused.
            Assert.False(d.validateTheCode(Gs1().Replace("240", "241"), 1, Layout()))
            ' Without MixPatch an unknown herb X passes. Under MixPatch a second batch of X
            ' passes, but herb Y is refused.
            Assert.True(d.validateTheCode("X,B1,20270131,6,1", 1, Layout()))
            d.MixPatch = True
            Assert.True(d.validateTheCode("X,B2,20270131,6,1", 1, Layout()))
            Assert.False(d.validateTheCode("Y,B2,20270131,6,1", 1, Layout()))
            Dim dtMoved As DataTable = Layout()
            ' Swapping the item and batch positions makes X the herb and B3 the batch, so the herb
            ' still matches X under MixPatch.
            dtMoved.Select("dynBar_name = 'item_id'")(0)("dynBar_val") = "1"
            dtMoved.Select("dynBar_name = 'batch_no'")(0)("dynBar_val") = "0"
            Assert.True(d.validateTheCode("B3,X,20270131,6,1", 1, dtMoved))
            Assert.Equal(3, oAnswer.Count)
        End Using
    End Sub

    <Fact> Public Sub ScannedHerb_IsFoundCheckedAndBounded()
        Dim v As New Visit
        Dim d = v.Dispenser()
        Dim grd As New DataGridView With {.DataSource = d.readDispenseDetail(v.DispID, "1", "0")}
        ' The expiry 20200131 is past, so isValidBatch asks: No refuses the batch and Yes accepts
        ' it.
        Assert.True(d.validateTheCode(v.HerbA & ",B1,20200131,6,1", 1, Layout()))
        Dim dvHerb As DataView = d.readHerbInfo(v.HerbA)
        Assert.True(d.isValidInputHerb(dvHerb, grd))
        Assert.Equal({5.4, 6.6}, d.calDispBound(grd.DataSource, dvHerb).Select(Function(x) Math.Round(x, 6)))
        Using New Answer(DialogResult.No)
            Assert.False(d.isValidBatch())
        End Using
        Using oAnswer As New Answer(DialogResult.Yes)
            Assert.True(d.isValidBatch())
            ' An expiry of today passes without a question, so only the earlier call opened a box.
            Assert.True(d.validateTheCode(v.HerbA & ",B1," & Date.Today.ToString("yyyyMMdd") & ",6,1", 1, Layout()))
            Assert.True(d.isValidBatch())
            Assert.Equal(1, oAnswer.Count)
        End Using
        ' A 9 before a herb id is that herb's barcode in a Visit, so this scan finds HerbB;
        ' readHerbInfo with no argument reads the herb last validated.
        Assert.True(d.validateTheCode("9" & v.HerbB, 1, Layout()))
        Assert.Equal(v.HerbB, d.readHerbInfo()(0)("herb_id"))
        Assert.True(d.isValidBatch())
        ' A herb from another visit is not on this dispense's lines, so it is refused.
        Assert.False(d.isValidInputHerb(New Visit().Dispenser().readHerbInfo(), grd))
        ' calDispBound gives Nothing for a herb not on the lines.
        Assert.Null(d.calDispBound(grd.DataSource, Query("SELECT 'none' AS herb_id").DefaultView))
        ' Typing an id in mode 0 leaves Barcode at the last scanned value.
        d.validateTheCode(v.HerbB, 0, Layout())
        Assert.True(d.isValidInputHerb(d.readHerbInfo(v.HerbB), grd))
        Assert.Equal("9" & v.HerbB, d.Barcode)
        ' 2.9999999 gives 3.0 but 2.46 gives 2.4, so float noise just below a step rounds up while
        ' a real 0.06 is dropped.
        Assert.Equal({"3.0", "2.4"}, {d.getDispQtyValue(2.9999999), d.getDispQtyValue(2.46)})
        ' The dispensed text is recognised in traditional, simplified and English forms; the
        ' pending text is not.
        Assert.Equal({True, True, True, False}, {"已調配", "已调配", "Completed", "未調配"}.Select(Function(s) d.isDispensedHerb(s)))
    End Sub

End Class
