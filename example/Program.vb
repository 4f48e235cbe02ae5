''' <summary>
''' A form with a SplitProgressBar: a worker thread copies 20 files of 10 parts each, the top bar
''' counting the files and the bottom bar the parts of the current file.
''' </summary>
Module Program

    Sub Main()
        Dim bar As New SplitProgressBar.SplitProgressBar With {.Dock = DockStyle.Fill, .SyncTopAndBottom = False, .GradientBars = True}
        bar.PanelDetails.TextLabel = "Copying files"
        bar.BarTop.BarMax = 20
        bar.BarTop.BarStep = 1
        bar.BarBottom.BarMax = 100
        bar.BarBottom.BarStep = 10

        Dim form As New Form With {.Text = "SplitProgressBar example", .ClientSize = New Size(400, 40)}
        form.Controls.Add(bar)
        Dim worker As New Thread(
            Sub()
                For file = 1 To 20
                    bar.BarBottom.BarValue = 0
                    For part = 1 To 10
                        Thread.Sleep(30)
                        bar.PerformBottomStep()
                    Next
                    bar.PerformTopStep()
                Next
            End Sub) With {.IsBackground = True}
        AddHandler form.Shown, Sub() worker.Start()
        Application.Run(form)
    End Sub

End Module
