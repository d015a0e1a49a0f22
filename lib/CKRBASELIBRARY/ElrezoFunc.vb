''' <summary>
''' Shared conversions and helpers used by the dialogs.
''' </summary>
Public Class ElrezoFunc

    ''' <summary>
    ''' Converts a value read from a DataRow or a control. Nothing, DBNull, empty and non-numeric text
    ''' give the default; numeric text converts ("01" gives 1, "15000.0000" gives 15000).
    ''' </summary>
    Public Shared Function CnvCInt(ByVal value As Object, Optional ByVal defValue As Integer = 0) As Integer
        Return If(IsNumeric(value), CInt(value), defValue)
    End Function

    Public Shared Function CnvCShort(ByVal value As Object, Optional ByVal defValue As Short = 0) As Short
        Return If(IsNumeric(value), CShort(value), defValue)
    End Function

    Public Shared Function CnvCLng(ByVal value As Object, Optional ByVal defValue As Long = 0) As Long
        Return If(IsNumeric(value), CLng(value), defValue)
    End Function

    Public Shared Function CnvCDec(ByVal value As Object, Optional ByVal defValue As Decimal = 0) As Decimal
        Return If(IsNumeric(value), CDec(value), defValue)
    End Function

    ''' <summary>
    ''' Nothing, DBNull and empty text give the default.
    ''' </summary>
    Public Shared Function CnvCStr(ByVal value As Object, Optional ByVal defValue As String = "") As String
        Dim text As String = If(IsDBNull(value), Nothing, CStr(value))
        Return If(String.IsNullOrEmpty(text), defValue, text)
    End Function

    ''' <summary>
    ''' Checks the RadioButton inside the panel whose name is "rb" and the enum member's name of value.
    ''' </summary>
    Public Shared Sub IsCheckedEnumValue(ByVal panel As Panel, ByVal enumType As Type, ByVal value As Integer)
        Dim name As String = "rb" & [Enum].GetName(enumType, value)
        For Each radio As RadioButton In panel.Children.OfType(Of RadioButton)()
            If radio.Name = name Then radio.IsChecked = True
        Next
    End Sub

End Class

''' <summary>
''' The same helpers under their other name.
''' </summary>
Public Class CkrFunc
    Inherits ElrezoFunc
End Class
