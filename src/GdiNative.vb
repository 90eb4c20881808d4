Option Explicit On

''' <summary>
''' ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
''' 概要･･･WindowsAPIの定数/引数/戻り値等の定義を行うモジュール
''' ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
''' </summary>
Module GdiNative

#Region "定数宣言"

    ''' <summary>
    ''' Raster-operation codes for the dwRop argument of BitBlt. SrcPaint combines source and
    ''' destination pixels with a bitwise OR.
    ''' </summary>
    Public Const SrcPaint As Integer = 15597702
    ''' <summary>
    ''' SrcCopy copies the source rectangle onto the destination unchanged.
    ''' </summary>
    Public Const SrcCopy As Integer = 13369376
    ''' <summary>
    ''' SrcAnd combines source and destination pixels with a bitwise AND. A mask drawn with SrcAnd
    ''' followed by the image drawn with SrcPaint is the common GDI way to draw with transparency.
    ''' </summary>
    Public Const SrcAnd As Integer = 8913094

#End Region

#Region "宣言"

    ''' <summary>
    ''' グラフィックデバイス内の長方形のピクセルの集合を 
    ''' 指定のソースのデバイスからデスティネーションのデバイスに転送（描画）します。 
    ''' </summary>
    ''' <param name="hdcDest">転送先デバイスのデバイスコンテキストへのハンドル [in]</param>
    ''' <param name="nXDest">デスティネーション長方形の左上隅の x 軸の論理座標 [in]</param>
    ''' <param name="nYDest">デスティネーション長方形の左上隅の y 軸の論理座標 [in]</param>
    ''' <param name="nWidth">ソースおよびデスティネーション長方形の幅（論理単位） [in]</param>
    ''' <param name="nHeight">ソースおよびデスティネーション長方形の高さ（論理単位） [in]</param>
    ''' <param name="hdcSrc">転送元デバイスのデバイスコンテキストへのハンドル [in]</param>
    ''' <param name="nXSrc">ソース長方形の左上隅の x 軸の論理座標 [in]</param>
    ''' <param name="nYSrc">ソース長方形の左上隅の y 軸の論理座標 [in]</param>
    ''' <param name="dwRop">ラスタオペレーションコード。 
    ''' このコードはソース ピクセルの値の組み合わせにデスティネーション デバイスから 
    ''' 現在のブラシの値を取得するときにデスティネーションピクセルの最終的な値を 
    ''' 定義します（デスティネーションのコンテキスト内で）。
    ''' これらのコードのリストについては ROP3 Code を参照してください。
    ''' [in]
    ''' </param>
    ''' <returns>関数が成功した場合、戻り値は0以外です。</returns>
    <System.Runtime.InteropServices.DllImportAttribute("GDI32.DLL", EntryPoint:="BitBlt", CharSet:=System.Runtime.InteropServices.CharSet.Auto, SetLastError:=True)> _
        Public Function BitBlt(ByVal hdcDest As IntPtr, ByVal nXDest As Integer, ByVal nYDest As Integer, ByVal nWidth As Integer, _
                               ByVal nHeight As Integer, ByVal hdcSrc As IntPtr, ByVal nXSrc As Integer, ByVal nYSrc As Integer, _
                               ByVal dwRop As Integer) As Boolean
    End Function

#End Region


End Module
