Imports System.IO
Imports braledex

' Stores the words given on the command line and prints the word table and a new user number.
Module Program
    Sub Main(words As String())
        Dim data As New ClsData()
        data.ExeNonQuerySQL(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "schema.sql")))
        For i = 0 To words.Length - 1
            Dim row = {New ClsData.aFieldParm("ID", i + 1, SqlDbType.Int), New ClsData.aFieldParm("WD", words(i), SqlDbType.NVarChar)}
            data.ExeCmdWithParms(ClsData.ExecuteCmd.cmdInsert, "Word", row, "")
        Next
        For Each row As DataRow In data.GetWordTable().Rows
            Console.WriteLine(row("ID") & vbTab & row("WD"))
        Next
        Console.WriteLine("new user number: " & data.getNewUserNo())
        data.Close()
    End Sub
End Module
