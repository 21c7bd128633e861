' Shows queued log entries in a list view. On load it fills the image list, whose order gives each
' priority its icon; a timer then drains ObtaTo's pending log items into rows.
Option Strict On

Public Class EventLog
    Private Sub EventLog_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Me.ImgLst.Images.Add(My.Resources.ImgNormal)
        Me.ImgLst.Images.Add(My.Resources.ImgHigh)
        Me.ImgLst.Images.Add(My.Resources.ImgLow)
        Me.ImgLst.Images.Add(My.Resources.ImgInfo)
        Me.ImgLst.Images.Add(My.Resources.ImgAvert)
        Me.ImgLst.Images.Add(My.Resources.ImgError)
        Me.Timer1.Enabled = True
        Me.LV.Items.Clear()
    End Sub
    Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        Do While ObtaTo.CountNextLog > 0
            Dim vLogItem As ClsLogItem = ObtaTo.GetNextLog
            Dim vItem As ListViewItem

            ' The priority value is used as the image index, so the order of Images.Add in the
            ' load handler has to match the priority values.
            vItem = Me.LV.Items.Add("", CInt(vLogItem.Prio))
            vItem.SubItems.Add(vLogItem.Heure.ToString)
            vItem.SubItems.Add(vLogItem.Source.ToString)
            vItem.SubItems.Add(vLogItem.Message.ToString)
            ' Selecting and scrolling to each new row keeps the latest entry in view.
            vItem.Selected = True
            vItem.EnsureVisible()
        Loop
    End Sub
End Class
