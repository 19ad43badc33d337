Imports boUIExt

''' <summary>The host's part: connects to the company database, starts the add-on, opens a form type and prints it.</summary>
Module Program
    Sub Main(args As String())
        Dim app = Application.Connect(args(0))
        Q0010.AddOn.Start(app)
        Dim params As FormCreationParams = app.CreateObject(BoCreatableObjectType.cot_FormCreationParams)
        params.FormType = args(1)
        Dim form = app.Forms.AddEx(params)
        Console.WriteLine($"{form.TypeEx} ({form.Mode})")
        For Each it In form.Items.Values
            Dim m = TryCast(it.Specific, Matrix)
            Console.WriteLine($"{it.UniqueID} = {it.Value}")
            For r = 1 To If(m Is Nothing, 0, m.VisualRowCount)
                Dim row = r
                Console.WriteLine($"  {row}: " & String.Join(", ", m.Columns.Keys.Select(Function(c) $"{c}={m.GetValue(c, row)}")))
            Next
        Next
        Console.WriteLine("Status bar: " & app.StatusBarMessage)
    End Sub
End Module
