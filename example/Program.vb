''' <summary>
''' A host program for conFtp: puts the bar on a form and, once the form is shown, runs one
''' transfer from the command line: get|put SERVER USER PASSWORD SERVERFILE LOCALFILE
''' </summary>
Module Program

    Sub Main(ByVal args As String())
        Dim frmMain As New Form()
        Dim conBar As New conFtp()

        frmMain.Text = "conFtp"
        frmMain.Controls.Add(conBar)
        AddHandler frmMain.Shown,
            Sub()
                If args(0) = "get" Then
                    conBar.gfnc_blnGetFile(args(1), args(2), args(3), args(4), args(5))
                Else
                    conBar.gfnc_blnPutFile(args(1), args(2), args(3), args(4), args(5))
                End If
            End Sub

        Application.Run(frmMain)
    End Sub

End Module
