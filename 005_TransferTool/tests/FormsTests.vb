Imports System.Windows.Forms

Public Class FormsTests

    ''' <summary>
    ''' Every form's InitializeComponent reads its icons, image lists and images from its .resx.
    ''' </summary>
    <Fact>
    Public Sub EveryFormLoadsItsResources()
        For Each t In GetType(TransferTool.mGlobals).Assembly.GetTypes().Where(Function(x) x.IsSubclassOf(GetType(Form)))
            Using f As Form = CType(Activator.CreateInstance(t), Form)
                Assert.NotNull(f.Name)
            End Using
        Next
    End Sub

End Class
