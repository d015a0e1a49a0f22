''' <summary>
''' One item of a combo box: the code it stands for and the name it shows.
''' </summary>
Public Class ComboItemParts

    Public Sub New(ByVal code As String, ByVal name As String)
        Me.Code = code
        Me.Name = name
    End Sub

    Public Property Code As String
    Public Property Name As String

End Class

''' <summary>
''' What a list dialog lists.
''' </summary>
Public Enum ENM_DIALOG_TYPE
    Koji
    User
    Gyousha
    MiharaiKamoku
End Enum
