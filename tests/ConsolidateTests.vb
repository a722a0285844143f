Imports Xunit

''' <summary>
''' Runs the built program under mono with HOME set to a new folder holding Desktop/xlsx/sample1
''' and sample2, since the program ends the process when it is done.
''' </summary>
Public Class ConsolidateTests

    ' fixtures/sample2.xlsx has an unmapped first column, then the sample2 headers of keys 0 to
    ' 54 in order, each data cell named after its key.
    Private Const Sample2Row As String = "s0,s1,s2,s3,s4,s5,s6,s7,s8,s9,s10,s11,s12,s13,s14,s15,s16,s17,s18,s19,s20,s21,s22,s23,s24,s25,s26,s27,s28,s29,s30,s31,s32,s33,s34,s35,s36,s37,s38,s39,s40,s41,s42,s43,s44,s45,s46,s47,s48,s49,s50,s51,s52,s53,s54,TBD,TBD,TBD"

    ' fixtures/sample1.xlsx has rows a and b on sheet 1 and row c on sheet 2; each mapped cell is
    ' named after its output key; SITE-NAME and Diversity ("@T@R") sit in source columns 1 and 35
    ' on sheet 1, and in columns 2 and 21 on sheet 2.
    Private Shared Function Sample1Row(name As String) As String
        Return Replace("@0,@1,NA,TBD,NA,NA,NA,NA,NA,NA,NA,NA,NA,NA,NA,NA,NA,NA,@1,@19,@20,@21,@22,@23,@24,@25,@26,@27,@28,@29,NA,@31,@32,@33,@34,@35,NA,NA,TBD,@39,TBD,TBD,TBD,TBD,@T,@R,NA,NA,@48,NA,NA,NA,NA,NA,TBD,TBD,TBD,TBD", "@", name)
    End Function

    Private Shared Function NewHome() As String
        Dim home As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        For Each sample As String In {"sample1", "sample2"}
            Directory.CreateDirectory(Path.Combine(home, "Desktop", "xlsx", sample))
            File.Copy(Path.Combine(AppContext.BaseDirectory, "fixtures", sample & ".xlsx"), Path.Combine(home, "Desktop", "xlsx", sample, "site.xlsx"))
        Next
        Return home
    End Function

    Private Shared Function Run(home As String) As Integer
        Dim start As New ProcessStartInfo("mono", """" & Path.Combine(AppContext.BaseDirectory, "ConsolidatorConsole.exe") & """") With {.UseShellExecute = False, .RedirectStandardOutput = True}
        start.EnvironmentVariables("HOME") = home
        start.EnvironmentVariables("MONO_IOMAP") = "all"
        Using program As Process = Process.Start(start)
            program.StandardOutput.ReadToEnd()
            program.WaitForExit()
            Return program.ExitCode
        End Using
    End Function

    Private Shared Function Consolidate(home As String) As String()
        Assert.Equal(0, Run(home))
        Return File.ReadAllLines(Path.Combine(home, "Desktop", "consolidated-XLSX.csv"))
    End Function

    <Fact>
    Public Sub WritesBothLayoutsUnderTheFixedHeader()
        Dim lines As String() = Consolidate(NewHome())

        Assert.Equal(58, Split(lines(0), ",").Length)
        Assert.StartsWith("Market Name,Cascade,", lines(0))
        Assert.Equal(Sample2Row, lines(1))
        Assert.Equal({Sample1Row("a"), Sample1Row("b"), Sample1Row("c")}.OrderBy(Function(row) row), lines.Skip(2).OrderBy(Function(row) row))
    End Sub

    <Fact>
    Public Sub DeletesOldCsvAndSkipsAFileThatIsNoWorkbook()
        Dim home As String = NewHome()
        Dim oldCsv As String = Path.Combine(home, "Desktop", "xlsx", "sample1", "old.csv")
        File.WriteAllText(oldCsv, "h" & vbCrLf & "h" & vbCrLf & "h" & vbCrLf & "stale" & vbCrLf)
        File.WriteAllText(Path.Combine(home, "Desktop", "xlsx", "sample2", "broken.xlsx"), "not a workbook")

        Dim lines As String() = Consolidate(home)

        Assert.False(File.Exists(oldCsv))
        Assert.Equal(5, lines.Length)
        Assert.Equal(Sample2Row, lines(1))
    End Sub

    <Fact>
    Public Sub FailsWhenTheOutputCannotBeWritten()
        Dim home As String = NewHome()
        Directory.CreateDirectory(Path.Combine(home, "Desktop", "consolidated-XLSX.csv"))

        Assert.Equal(1, Run(home))
    End Sub

End Class
