Imports System.IO

''' <summary>
''' Checks the helpers of cls_PelnotraCommonFunction for rounding, parsing text, era dates, copying
''' files, forbidden characters, ages, error boxes, label regions and the library folder. xUnit
''' builds a fresh instance of this class for each test, so each test gets its own icf. A test that
''' expects a message box runs the call inside Shown, which returns the box's title and text. Shown
''' returns Nothing when no box appears, so asserting Null means the call showed no message. Some
''' calls go through the module-level ValEx, IsNumericEx and NullToInt rather than through the
''' instance.
''' </summary>
Public Class CommonFunctionTests
    Private ReadOnly icf As New cls_PelnotraCommonFunction()

    ''' <summary>
    ''' The cases fix that 四捨五入 rounds halves away from zero and that 切捨 and 切上 work on the
    ''' magnitude. For example, -2.7 truncates to -2 and -2.1 rounds up to -3, each the mirror of
    ''' its positive case.
    ''' </summary>
    <Theory>
    <InlineData(2.5, cls_PelnotraCommonFunction.端数処理.四捨五入, 3.0)>
    <InlineData(-2.5, cls_PelnotraCommonFunction.端数処理.四捨五入, -3.0)>
    <InlineData(2.7, cls_PelnotraCommonFunction.端数処理.切捨, 2.0)>
    <InlineData(-2.7, cls_PelnotraCommonFunction.端数処理.切捨, -2.0)>
    <InlineData(2.1, cls_PelnotraCommonFunction.端数処理.切上, 3.0)>
    <InlineData(-2.1, cls_PelnotraCommonFunction.端数処理.切上, -3.0)>
    Public Sub 端数処理_三つの方法を負の値では鏡のように(ByVal value As Double, ByVal mode As Integer, ByVal expected As Double)
        Assert.Equal(expected, icf.Calc_端数処理(value, mode))
    End Sub

    <Fact>
    Public Sub 数値と日付の入力()
        Dim number As Double
        Dim day As Date
        Assert.Equal(12.5, icf.ValEx("12.5"))
        ' Text that is not a number gives 0 rather than an exception, and so does empty text
        ' further down.
        Assert.Equal(0.0, icf.ValEx("abc"))
        ' The thousands separator is accepted, and the parsed value comes back through the ByRef
        ' argument.
        Assert.True(icf.IsNumericEx("1,000", number))
        Assert.Equal(1000.0, number)
        Assert.False(icf.IsNumericEx("abc", number))
        Assert.True(icf.IsDateEx("2026/01/10", day))
        Assert.Equal(New Date(2026, 1, 10), day)
        ' Month 13 makes IsDateEx false, so a date that does not exist is rejected rather than
        ' rolled over.
        Assert.False(icf.IsDateEx("2026/13/10", day))
        Assert.Equal(-3.25, ValEx("-3.25"))
        Assert.Equal(0.0, ValEx(""))
        Assert.True(IsNumericEx("7", number))
        Assert.False(IsNumericEx("七", number))
        ' DBNull becomes 0, and numeric text is parsed.
        Assert.Equal(0, NullToInt(DBNull.Value))
        Assert.Equal(42, NullToInt("42"))
    End Sub

    <Fact>
    Public Sub 和暦は平成と令和の境で変わり_LongToDateは八桁だけ()
        Assert.Equal("平成31年4月30日", icf.WarekiFormat(New Date(2019, 4, 30), "ggy年M月d日"))
        Assert.Equal("令和1年5月1日", icf.WarekiFormat(New Date(2019, 5, 1), "ggy年M月d日"))
        Assert.Equal("2019/10/01", icf.LongToDate("20191001"))
        ' Seven digits give empty text, so only an eight-digit yyyyMMdd value is formatted.
        Assert.Equal("", icf.LongToDate("2019101"))
    End Sub

    <Fact>
    Public Sub FileCopy_先のフォルダーを作り_上書きせず_失敗を知らせる()
        Dim dir As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
        Dim source As String = Path.Combine(dir, "元.txt")
        Dim target As String = Path.Combine(dir, "新しい", "先.txt")
        Directory.CreateDirectory(dir)
        File.WriteAllText(source, "一")
        ' The target folder does not exist yet, so the copy succeeds only if FileCopy creates it,
        ' and it must do so without showing a box.
        Assert.Null(Shown(Sub() Assert.True(icf.FileCopy(source, target))))
        Assert.Equal("一", File.ReadAllText(target))

        File.WriteAllText(source, "二")
        ' Copying again onto the same target fails with a box naming the file, and the first
        ' copy's content stays, so FileCopy does not overwrite.
        Assert.Equal("既にファイルが存在します" & vbCrLf & "FILE:" & target, Shown(Sub() Assert.False(icf.FileCopy(source, target)))(1))
        Assert.Equal("一", File.ReadAllText(target))

        Dim missing As String = Path.Combine(dir, "無い.txt")
        Assert.Equal("コピー元ファイルが見つかりません" & vbCrLf & "FILE:" & missing, Shown(Sub() Assert.False(icf.FileCopy(missing, target & "2")))(1))
        Assert.False(File.Exists(target & "2"))
        Directory.Delete(dir, True)
    End Sub

    <Fact>
    Public Sub 禁止文字は全角でも拒む()
        Assert.True(icf.CheckStringRestricted("仕入先ABC-1"))
        ' Each character listed in RestrictedMsg, once the ※ mark and the spaces are dropped, must
        ' be refused when it sits between two letters.
        For Each c As Char In icf.RestrictedMsg.Replace("※", "").Replace(" ", "")
            Assert.False(icf.CheckStringRestricted("A" & c & "B"), c)
        Next
        ' The full-width forms of = and ; are refused as well.
        Assert.False(icf.CheckStringRestricted("Ａ＝Ｂ"))
        Assert.False(icf.CheckStringRestricted("Ａ；Ｂ"))
    End Sub

    <Fact>
    Public Sub 年齢は誕生日の前日までひとつ少なく_月は前の誕生日から()
        ' Ages are counted from today. A birth date twenty years ago plus one day is still 19
        ' years, and 11 months past the last birthday.
        Dim today As Date = Date.Today
        Assert.Equal("20", icf.Get_年齢(today.AddYears(-20), cls_PelnotraCommonFunction.EN_年齢.年齢_歳のみ))
        Assert.Equal("19", icf.Get_年齢(today.AddYears(-20).AddDays(1), cls_PelnotraCommonFunction.EN_年齢.年齢_歳のみ))
        ' Twenty years and three months ago gives 3 months since the last birthday, and exactly
        ' twenty years gives 0.
        Assert.Equal("0", icf.Get_年齢(today.AddYears(-20), cls_PelnotraCommonFunction.EN_年齢.年齢_月のみ))
        Assert.Equal("3", icf.Get_年齢(today.AddYears(-20).AddMonths(-3), cls_PelnotraCommonFunction.EN_年齢.年齢_月のみ))
        Assert.Equal("11", icf.Get_年齢(today.AddYears(-20).AddDays(1), cls_PelnotraCommonFunction.EN_年齢.年齢_月のみ))
    End Sub

    <Fact>
    Public Sub ShowErrMsgは例外の文言を添えて見せる()
        Dim box() As String = Shown(Sub() icf.ShowErrMsg(New InvalidOperationException("壊れた"), "保存できません", "仕入先マスタ"))
        Assert.Equal({"仕入先マスタ", "保存できません" & vbCrLf & "[壊れた]"}, box)
    End Sub

    <Fact>
    Public Sub SetRegionToLabelは角を丸める()
        ' On a 100 by 40 label, the centre and points just inside the edges stay visible, while
        ' all four corner pixels are cut away.
        Using label As New Label With {.Width = 100, .Height = 40}
            icf.SetRegionToLabel(label)
            Assert.True(label.Region.IsVisible(50, 20))
            Assert.True(label.Region.IsVisible(5, 1))
            Assert.True(label.Region.IsVisible(95, 38))
            Assert.False(label.Region.IsVisible(0, 0))
            Assert.False(label.Region.IsVisible(99, 0))
            Assert.False(label.Region.IsVisible(0, 39))
            Assert.False(label.Region.IsVisible(99, 39))
        End Using
    End Sub

    <Fact>
    Public Sub AppPathはライブラリのフォルダー()
        ' Changing the working directory shows that AppPath follows the folder of
        ' PelnotraDialog.dll, not the current directory. The old directory is restored before the
        ' assertion, so a failed assertion does not leave it changed.
        Dim here As String = Environment.CurrentDirectory
        Environment.CurrentDirectory = Path.GetTempPath()
        Dim folder As String = icf.AppPath
        Environment.CurrentDirectory = here
        Assert.True(File.Exists(Path.Combine(folder, "PelnotraDialog.dll")))
    End Sub

    <Fact>
    Public Sub 仕入先マスタの共通変数()
        ' Both shared module variables must already hold instances before any form uses them.
        Assert.IsType(Of cls_PelnotraCommonFunction)(p_clsICF)
        Assert.IsType(Of cls_COP仕入先)(p_cls仕入先)
    End Sub
End Class
