''' <summary>The sample model and BMP database of tests/data, copied to a new folder for each test.</summary>
Module SampleData
    Function CopyToNewFolder() As String
        Dim lFolder As String = IO.Path.Combine(IO.Path.GetTempPath, "BMPTool Test" & Guid.NewGuid.ToString("N")) 'a path with a space
        IO.Directory.CreateDirectory(lFolder)
        For Each lFile As String In IO.Directory.GetFiles(IO.Path.Combine(IO.Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly.Location), "data"))
            IO.File.Copy(lFile, IO.Path.Combine(lFolder, IO.Path.GetFileName(lFile)))
        Next
        Return lFolder
    End Function

    ''' <summary>The main form as the application makes it; the first starts the status monitor built beside the tests.</summary>
    Function NewMainForm() As BMPTool.frmMain
        Return New BMPTool.frmMain
    End Function
End Module
