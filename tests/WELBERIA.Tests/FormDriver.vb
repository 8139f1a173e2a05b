Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Drives the real frmBender as a user would: shows it, then calls the handlers its controls
''' are wired to and reads the fields they leave behind.
''' </summary>
Friend Module FormDriver
    Private Const Members As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance

    Function OpenBender() As frmBender
        Dim f As New frmBender()
        f.Show()
        Application.DoEvents()
        Return f
    End Function

    'Calls a private method of the form; an event handler gets (form, EventArgs.Empty)
    Function Run(f As frmBender, name As String) As Object
        Dim m As MethodInfo = GetType(frmBender).GetMethod(name, Members)
        Dim args As Object() = If(m.GetParameters().Length = 2, New Object() {f, EventArgs.Empty}, Nothing)
        Return m.Invoke(f, args)
    End Function

    'A user's click on a control, which Mono does not raise for a Checked set in code
    Sub Click(c As Control)
        GetType(Control).GetMethod("OnClick", Members).Invoke(c, New Object() {EventArgs.Empty})
    End Sub

    Function Field(Of T)(f As frmBender, name As String) As T
        Return CType(GetType(frmBender).GetField(name, Members).GetValue(f), T)
    End Function

    Sub SetField(f As frmBender, name As String, value As Object)
        GetType(frmBender).GetField(name, Members).SetValue(f, value)
    End Sub

    'What pbSource_Click does with an image once it has been read from a file or the clipboard
    Function LoadSource(f As frmBender, bm As WELBERIABitmapClass) As WELBERIABitmapClass
        SetField(f, "bmSrc", bm)
        Run(f, "GetAndRenderBM")
        Run(f, "SetGadgets")
        Return bm
    End Function

    Function Result(f As frmBender) As WELBERIABitmapClass
        Return Field(Of WELBERIABitmapClass)(f, "bmDst")
    End Function

    'The 24-bit image shown in the destination box
    Function Shown(f As frmBender) As Bitmap
        Return CType(f.pbDest.BackgroundImage, Bitmap)
    End Function
End Module
