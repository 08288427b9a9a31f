''' <summary>
''' Chooses up to five polygon layers for DefineHRUs (index 0 of each combo is "no layer") and
''' runs the two HRU jobs. Closing it lets the geographic form open a new one.
''' </summary>
Public Class frmHRU

    Public Sub New()
        InitializeComponent()
        For Each cmb As ComboBox In New ComboBox() {CmbLayer1, CmbLayer2, CmbLayer3, CmbLayer4, CmbLayer5}
            fillCombos_pol(cmb, g_MW1, "(no layer)")
        Next
    End Sub

    Private Sub btnDefineHRUs_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnDefineHRUs.Click
        HRU.DefineHRUs()
    End Sub

    Private Sub btnSubRivGround_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSubRivGround.Click
        HRU.SubRivGroundWaterHRU()
    End Sub

    Private Sub frmHRU_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles Me.FormClosed
        HRUcreated = False
    End Sub
End Class
