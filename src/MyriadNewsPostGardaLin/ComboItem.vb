Namespace MyriadNewsPostGardaLin
''' <summary>
''' One entry of a combo box bound by DisplayMember "Name" and ValueMember "Value".
''' </summary>
Public Class ComboItem

    Public Property Name As String
    Public Property Value As Object

    Public Sub New(ByVal Name As String, ByVal Value As Object)
        Me.Name = Name
        Me.Value = Value
    End Sub

End Class
End Namespace
