' Hosts the licence control in a form: LicenseTool <component key> <product family>
Module Program

    Sub Main(args As String())
        If args.Length < 2 Then
            Console.WriteLine("usage: LicenseTool <component key> <product family>")
            Return
        End If
        Dim tool As New DalreRio.TBLicenseTool(args(0), args(1))
        Dim form As New Form With {.Text = "License " & args(1), .ClientSize = tool.Size}
        form.Controls.Add(tool)
        Application.Run(form)
    End Sub

End Module
