''' <summary>
''' Starts the application with visual styles and runs frmHlavne until it closes.
''' </summary>
Module Start

    <System.STAThread()> _
    Sub Main()
        System.Windows.Forms.Application.EnableVisualStyles()
        System.Windows.Forms.Application.Run(New frmHlavne())
    End Sub
End Module
