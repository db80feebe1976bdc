' Plain stand-in for Windows Installer's managed library (Microsoft.Deployment.WindowsInstaller),
' which drives msi.dll and can't be had here. The installed products are the lines of products.txt in
' the working folder, each ProductCode;ProductName;ProductVersion; a stand-in package is a text file
' holding one such line.
Imports System.IO

Public Class ProductInstallation
    Friend Const ProductsFile As String = "products.txt"

    Public ReadOnly Property ProductCode As String
    Public ReadOnly Property ProductName As String
    Public ReadOnly Property ProductVersion As Version

    Friend Sub New(line As String)
        Dim fields = line.Split(";"c)
        ProductCode = fields(0)
        ProductName = fields(1)
        ProductVersion = New Version(fields(2))
    End Sub

    Public Shared ReadOnly Property AllProducts As IEnumerable(Of ProductInstallation)
        Get
            If Not File.Exists(ProductsFile) Then Return New ProductInstallation() {}
            Return File.ReadAllLines(ProductsFile).Where(Function(line) line.Trim <> "").Select(Function(line) New ProductInstallation(line.Trim)).ToList
        End Get
    End Property
End Class

Public Class Installer
    ''' <summary>Records the package's product in products.txt, in place of a line with its ProductCode.</summary>
    Public Shared Sub InstallProduct(packagePath As String, commandLine As String)
        Dim packageLine = File.ReadAllText(packagePath).Trim
        Dim package = New ProductInstallation(packageLine)
        Dim lines = ProductInstallation.AllProducts.Where(Function(product) product.ProductCode <> package.ProductCode).
            Select(Function(product) String.Join(";", product.ProductCode, product.ProductName, product.ProductVersion)).ToList
        lines.Add(packageLine)
        File.WriteAllLines(ProductInstallation.ProductsFile, lines)
    End Sub
End Class
