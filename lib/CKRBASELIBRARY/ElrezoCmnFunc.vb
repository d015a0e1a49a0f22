''' <summary>
''' Shared types of the accounting program.
''' </summary>
Public Class ElrezoCmn

    ''' <summary>
    ''' How a project (工事) stands against the current period.
    ''' </summary>
    Public Enum KrsEnm
        ''' <summary>Carries amounts from earlier periods (前期工事).</summary>
        KRS_ZENKIKOJI
        ''' <summary>Started in the current period (当期工事).</summary>
        KRS_TOUKIKOJI
    End Enum

End Class

Public Class CkrCmn
    Inherits ElrezoCmn
End Class

Public Class ElrezoCmnFunc

    ''' <summary>
    ''' Classifies a project by what KF23 (Com database) carries for it from earlier periods: a
    ''' project with any row whose carried figure is not 0 is KRS_ZENKIKOJI, any other KRS_TOUKIKOJI.
    ''' kbn chooses the carried figure: 0 the amount (前期迄累計金額), any other value the quantity
    ''' (前期迄累計数量).
    ''' </summary>
    Public Shared Function KojDecision(ByVal kbn As Integer, ByVal kojiCd As Integer) As ElrezoCmn.KrsEnm
        Dim column As String = If(kbn = 0, "前期迄累計金額", "前期迄累計数量")
        Using con As New SqlConnection(ELREZOConnectionInfo.ConnectionStringCom)
            Using cmd As New SqlCommand("SELECT COUNT(*) FROM KF23 WHERE 工事コード = @kojiCd AND " & column & " <> 0", con)
                cmd.Parameters.AddWithValue("@kojiCd", kojiCd)
                con.Open()
                Dim carried As Integer = CInt(cmd.ExecuteScalar())
                Return If(carried > 0, ElrezoCmn.KrsEnm.KRS_ZENKIKOJI, ElrezoCmn.KrsEnm.KRS_TOUKIKOJI)
            End Using
        End Using
    End Function

End Class

Public Class CkrCmnFunc
    Inherits ElrezoCmnFunc
End Class
