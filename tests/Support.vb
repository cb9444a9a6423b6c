Imports System.Reflection
Imports Seldevio.Calbevio.CMU
Imports Seldevio.Calbevio.CMU.Properties

' The window and the stand-in's units file are shared by the whole process.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Friend Module Support
   ''' <summary>
   ''' Writes the lines to a new units file and points the USB stand-in at it.
   ''' </summary>
   Public Sub Cable(ParamArray lines() As String)
      Dim file As String = IO.Path.GetTempFileName()
      IO.File.WriteAllLines(file, lines)
      Environment.SetEnvironmentVariable("CMU_UNITS", file)
   End Sub
   Public Function Unit(ByVal serial As String) As String
      Return "unit " & serial & " " & Messages.ExpectedDescription
   End Function
   Public Function Opened(ByVal ParamArray lines() As String) As Driver
      Cable(lines)
      Dim d As New Driver
      Assert.Equal(1UI, d.NumDevices)
      Assert.True(d.Open(0))
      Return d
   End Function

   Public Function Shown() As MainForm
      Dim form As New MainForm
      form.Show()
      Return form
   End Function
   Public Function Find(ByVal form As Form, ByVal name As String) As Control
      Return form.Controls.Find(name, True)(0)
   End Function
   Public Sub Click(ByVal form As Form, ByVal name As String)
      CType(Find(form, name), Button).PerformClick()
   End Sub
   Public Function SaveDialog(ByVal form As MainForm) As SaveFileDialog
      Return CType(GetType(MainForm).GetField("SaveFileDialog1", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(form), SaveFileDialog)
   End Function
   Public Function Settings() As Object
      Return Activator.CreateInstance(GetType(MainForm).Assembly.GetType("Seldevio.Calbevio.CMU.Properties.Settings"))
   End Function
End Module

''' <summary>
''' Answers every modal dialog while it lives, by clicking its button captioned OK, Save or one of
''' the given answers, and keeps the text fields of each dialog it answers.
''' </summary>
Friend Class Dialogs
   Implements IDisposable
   Public ReadOnly Texts As New List(Of String)
   Private ReadOnly m_Answers As New List(Of String) From {"OK", "Save"}
   Private ReadOnly m_Timer As New Timer With {.Interval = 100}

   Public Sub New(ByVal ParamArray answers() As String)
      m_Answers.AddRange(answers)
      AddHandler m_Timer.Tick, AddressOf Answer
      m_Timer.Start()
   End Sub
   Private Sub Answer(ByVal sender As Object, ByVal e As EventArgs)
      For Each dialog As Form In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.Modal).ToList()
         For Each field As FieldInfo In dialog.GetType().GetFields(BindingFlags.Instance Or BindingFlags.NonPublic)
            If field.FieldType Is GetType(String) Then Texts.Add(CStr(field.GetValue(dialog)))
         Next
         dialog.Controls.OfType(Of Button)().First(Function(b) m_Answers.Contains(b.Text)).PerformClick()
      Next
   End Sub
   Public Sub Dispose() Implements IDisposable.Dispose
      m_Timer.Dispose()
   End Sub
End Class
