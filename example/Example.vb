' The library's example: a few results of the common functions, the taxes read from M_90_消費税.
' Usage: mono PelnotraDialog.Example.exe "Server=127.0.0.1,PORT;Database=...;User ID=...;Password=..."
Module Example
    Sub Main(ByVal args() As String)
        p_clsICF.ConectionString = args(0)
        Console.WriteLine("2020/01/01 1,000円の外消費税: " & p_clsICF.Calc_消費税(20200101, 1000, cls_PelnotraCommonFunction.税込区分.外消費税))
        Console.WriteLine("2015/01/01 1,234円の外消費税 (四捨五入): " & p_clsICF.Calc_消費税(20150101, 1234, cls_PelnotraCommonFunction.税込区分.外消費税, cls_PelnotraCommonFunction.端数処理.四捨五入))
        Console.WriteLine("2015/01/01 1,080円の内消費税: " & p_clsICF.Calc_消費税(20150101, 1080))
        Console.WriteLine("LongToDate(""20191001""): " & p_clsICF.LongToDate("20191001"))
        Console.WriteLine("WarekiFormat(2019/10/01): " & p_clsICF.WarekiFormat(New Date(2019, 10, 1), "ggy年M月d日"))
    End Sub
End Module
