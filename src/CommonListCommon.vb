' Decides whether a tax classification entry may be offered for an account under the company's
' settings, and turns stored flag values into Booleans. InpCheck picks a display rule by account
' code, then applies the export and import settings. Each check can only clear the result and
' never restores it.
Imports OBLEVIK.CommonListCommon
Imports CKRBASELIBRARY.CkrFunc
Imports COMLIBRARY.COMMON

Public Class CommonListCommon
    ''' <summary>
    ''' Account codes below this value take the first display rule in InpCheck, and codes at or
    ''' above it take the second.
    ''' </summary>
    Const KRS_NKMCDTS As Int32 = 5000 '2017/11/20 6000-->5000へ変更

    ''' <summary>
    ''' Starts True and returns False once any check rejects the entry. Flag values outside the
    ''' listed cases leave the result unchanged. For example, code 6000 with display flag "1"
    ''' returns False, while code 100 with flag "1" stays True unless the export or import rules
    ''' reject it. CInt raises an exception when a flag is empty or not numeric.
    ''' </summary>
    Friend Shared Function InpCheck(ByVal stKF31 As stKF31, ByVal pstGetShozei As KRS_ST_PRMGETSHOZEI, ByVal pstKF30 As stKF30) As Boolean
        Dim bRet As Boolean = True

        If (pstGetShozei.sKmkCd < KRS_NKMCDTS) Then

            'COMソースコンバーター科目に対する表示レベル
            Select Case CInt(stKF31.cHyouji)
                Case 1
                    '''通常時使用する
                Case 3
                    '''通常時使用する（以前使っていたものが使える）
                Case 2
                    '''使用しない
                    bRet = False
            End Select
        Else
            '財務の科目
            Select Case CInt(stKF31.cHyouji)
                Case 1
                    '''通常時使用する
                    bRet = False
                Case 3
                    '''通常時使用する（以前使っていたものが使える）
                Case 2
                    '''使用しない
            End Select


        End If

        Select Case CInt(pstKF30.cYusyutuKbn)
            Case 1
                '輸出取引が発生する
                Select Case CInt(stKF31.cYusyutu)
                    Case 1
                        '使用可
                    Case 2
                        '使用不可
                        bRet = False
                End Select
            Case 2
                '輸出取引が発生しない
        End Select

        Select Case CInt(pstKF30.cYunyuKbn)
            Case 1
                '輸入取引が発生する
                Select Case CInt(stKF31.cYunyuu)
                    Case 1
                        '使用可
                    Case 2
                        '使用不可
                        bRet = False
                End Select

            Case 2
                '輸入取引が発生しない
        End Select

        Return bRet

    End Function

    ''' <summary>
    ''' Returns False for an empty string or one whose first character is "0", such as "0" or "05".
    ''' Any other text, e.g. "10" or "abc", gives True. A Nothing argument raises an exception at
    ''' the Length check.
    ''' </summary>
    Friend Shared Function judgeTF(ByVal inStr As String) As Boolean

        Dim bRet As Boolean = False
        If inStr.Length > 0 Then
            If inStr.IndexOf("0") = 0 Then
                bRet = False
            Else
                bRet = True
            End If
        Else
            bRet = False
        End If

        Return bRet
    End Function
    ''' <summary>
    ''' The numeric overloads return True for any nonzero value, negatives included, and False only
    ''' for zero.
    ''' </summary>
    Friend Shared Function judgeTF(ByVal inNum As Short) As Boolean
        Dim bRet As Boolean = False

        If inNum = 0 Then
            bRet = False
        Else
            bRet = True
        End If
        Return bRet
    End Function
    Friend Shared Function judgeTF(ByVal inNum As Integer) As Boolean
        Dim bRet As Boolean = False

        If inNum = 0 Then
            bRet = False
        Else
            bRet = True
        End If
        Return bRet
    End Function
    Friend Shared Function judgeTF(ByVal inNum As Long) As Boolean
        Dim bRet As Boolean = False
        If inNum = 0 Then
            bRet = False
        Else
            bRet = True
        End If
        Return bRet
    End Function

End Class
