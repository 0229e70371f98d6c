'***************************************************
'仕入先マスタ　パブリック宣言
'***************************************************
Option Strict Off
Option Explicit On

Imports System.Data.SqlClient
Module mdl9050COP_仕入先マスタ
    ''' <summary>
    ''' Shared instance of the common class; its ConectionString must be set before any of its
    ''' database helpers are used.
    ''' </summary>
    Public p_clsICF As cls_PelnotraCommonFunction = New cls_PelnotraCommonFunction() '共通クラス
    Public p_cls仕入先 As New cls_COP仕入先
    ''' <summary>
    ''' DBNull becomes 0. Any other value goes through CInt, which throws for text that is not
    ''' numeric.
    ''' </summary>
    Public Function NullToInt(ByVal Dest As Object) As Integer
        If IsDBNull(Dest) = False Then
            NullToInt = CInt(Dest)
        Else
            NullToInt = 0
        End If
    End Function

    '統一表記 Valに統一 
    Public Function ValEx(ByVal Value As String) As Double
        ' 数字に変換して返す
        Dim ret As Double = 0
        ' Failed parses give 0, using the current culture, in the same way as the class's ValEx.
        Try
            ret = Double.Parse(Value)
        Catch ex As Exception
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Uses invariant formatting with NumberStyles.Any; ret becomes 0 when parsing fails.
    ''' </summary>
    Public Function IsNumericEx(ByVal Value As String, ByRef ret As Double) As Boolean
        ' 半角数字列か判定する
        Return Double.TryParse(Value, _
            System.Globalization.NumberStyles.Any, _
            System.Globalization.NumberFormatInfo.InvariantInfo, _
            ret)
    End Function

End Module
