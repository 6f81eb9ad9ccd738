' Stand-in for Microsoft's ReportViewer 2010 redistributable installer (ReportViewer.exe): it records
' the product as Windows Installer does, under HKLM\SOFTWARE\Classes\Installer\Products\<packed
' product code> (Mono's registry here), and exits 0.
Imports Microsoft.Win32

Module ReportViewerSetup

    ' {C19B3EB6-B54C-3204-A4DF-88432E0C79F7} packed as Windows Installer writes product codes.
    Private Const ProductKey As String = "SOFTWARE\Classes\Installer\Products\6BE3B91CC45B40234AFD8834E2C0977F"

    Function Main() As Integer
        Using product = Registry.LocalMachine.CreateSubKey(ProductKey)
            product.SetValue("ProductName", "Microsoft ReportViewer 2010 Redistributable")
        End Using
        Console.WriteLine("Microsoft ReportViewer 2010 Redistributable installed.")
        Return 0
    End Function

End Module
