Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Opens Form1 as the program does and reaches its private members by name.
''' </summary>
Public Module FormHelper
    Public Const SettingsKey As String = "Software\TorneFen\MisaTor\"

    Public Function OpenForm() As MisaTor.Form1
        Dim form As New MisaTor.Form1
        form.Show()
        Application.DoEvents()
        Return form
    End Function

    Public Function Field(form As Object, name As String) As Object
        Return form.GetType().GetField(name, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).GetValue(form)
    End Function

    Public Function Control(form As Object, name As String) As Object
        Return Field(form, "_" & name)
    End Function

    Public Function CallMember(form As Object, name As String, ParamArray args() As Object) As Object
        Return form.GetType().GetMethod(name, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public, Nothing, args.Select(Function(a) a.GetType()).ToArray(), Nothing).Invoke(form, args)
    End Function
End Module
