Imports System.IO
Imports boUIExt

''' <summary>
''' The add-on's start: creates its tables where the company database lacks them and registers each
''' form class with the client under its form type.
''' </summary>
Public NotInheritable Class AddOn

    Public Shared Sub Start(app As Application)
        app.Execute(File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "Schema.sql")))
        For Each formType In {"Q0010", "Q0020", "Q0030", "Q0040", "Q0050", "Q0060", "Q0070", "Q0080", "Q0090", "Q0150", "Q0180", "Q0190", "B1250"}
            app.RegisterForm(formType, Type.GetType("Q0010." & formType))
        Next
        app.RegisterForm("150", GetType(Q0181))
        app.RegisterForm("M0090", GetType(Q0E010))
    End Sub

End Class
