''' <summary>
''' Holds one processing category: its code, its short name and a check flag.
''' </summary>
Friend Structure KRS_ST_GRDKAZEI
    Public sCode As Short                    '処理区分コード
    Public pKbnRName As String              '処理区分漢字略名
    Public bCheck As Boolean
End Structure

'消費税情報取得用を取得するときに使っていた領域
'今は使わなくなっているが残しておく
Friend Structure KRS_ST_PRMGETSHOZEI
    Public cInpKbn As String      '入力区分
    Public sKmkCd As Short         '科目コード
    Public cTaishaku As String    '貸借区分
    Public dKin As Decimal      '金額
    Public lYmd As Long           '発生年月日
    Public cTrKbn As String       '取引区分
    Public cKazeiKbn As String    '課税区分
    Public cJigyoKbn As String    '事業区分
    Public cRitsuKbn As String    '率区分
    Public cSKKbn As String       '課消区分
    Public dSotoZei As Decimal  '消費税額（外税額）    2011-01-26
    Public dUchiZei As Decimal  '消費税額（内税額）    2011-01-26
End Structure
