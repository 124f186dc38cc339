''' <summary>
''' Menu form whose four buttons each close this form, show FrmFrameWork and pass DrawLoop a
''' different map file name. DrawLoop returns only after its loop ends, and it then ends the whole
''' program, so code placed after that call in these handlers never runs.
''' </summary>
Public Class Form1

    Private Sub BtnMapaNormal_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnMapaNormal.Click
        Me.Close()
        FrmFrameWork.Show()
        FrmFrameWork.DrawLoop("test3.dtm")
    End Sub

    Private Sub BtnHugeMapa_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnHugeMapa.Click
        Me.Close()
        FrmFrameWork.Show()
        FrmFrameWork.DrawLoop("test2.dtm")
    End Sub

    Private Sub BtnMapascroll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnMapascroll.Click
        Me.Close()
        FrmFrameWork.Show()
        FrmFrameWork.DrawLoop("test1.dtm")
    End Sub


    Private Sub BtnMapaMulti_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnMapaMulti.Click
        Me.Close()
        FrmFrameWork.Show()
        FrmFrameWork.DrawLoop("test4.dtm")
    End Sub
End Class
