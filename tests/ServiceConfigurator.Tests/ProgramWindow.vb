Imports ServiceConfigurator

''' <summary>
''' Opens frmServiceConfigurator, the form My.Application opens, in an application domain whose base
''' directory is the test output folder with the trailing "/" the program's own domain gives it: the
''' class appends the config file's name to it directly, and the test host's domain leaves the "/" off.
''' </summary>
Public Class ProgramWindow
    Inherits MarshalByRefObject

    Dim form As frmServiceConfigurator

    Public Shared Function NewDomain() As AppDomain
        Dim setup As New AppDomainSetup With {.ApplicationBase = AppDomain.CurrentDomain.BaseDirectory & "/"}
        Return AppDomain.CreateDomain("ServiceConfigurator", Nothing, setup)
    End Function

    Public Shared Function Open(ByVal domain As AppDomain) As ProgramWindow
        Dim window As ProgramWindow = CType(domain.CreateInstanceAndUnwrap(GetType(ProgramWindow).Assembly.FullName, GetType(ProgramWindow).FullName), ProgramWindow)
        Assert.False(window.Show())
        Return window
    End Function

    ''' <summary>
    ''' Shows the form, which reads the settings in its Load, and tells whether that showed a message box.
    ''' </summary>
    Public Function Show() As Boolean
        form = New frmServiceConfigurator()
        Return ShowsMessage(AddressOf form.Show)
    End Function

    Public Function Text(ByVal name As String) As String
        Return form.Controls.Find(name, True)(0).Text
    End Function

    Public Sub Fill(ByVal name As String, ByVal value As String)
        form.Controls.Find(name, True)(0).Text = value
    End Sub

    ''' <summary>
    ''' Clicks the button and tells whether it showed a message box, closing it so the test goes on.
    ''' </summary>
    Public Function Click(ByVal name As String) As Boolean
        Return ShowsMessage(AddressOf CType(form.Controls.Find(name, True)(0), Button).PerformClick)
    End Function

    Private Function ShowsMessage(ByVal action As Action) As Boolean
        Dim shown As Boolean = False
        Dim timer As New System.Windows.Forms.Timer With {.Interval = 100}
        AddHandler timer.Tick,
            Sub()
                For Each other As Form In Application.OpenForms.Cast(Of Form)().Where(Function(f) f IsNot form).ToList()
                    shown = True
                    other.Close()
                Next
            End Sub
        timer.Start()
        action()
        timer.Dispose()
        Return shown
    End Function

End Class
