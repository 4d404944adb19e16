''' <summary>
''' The start, run as the program runs it, on a saved configuration file and on a missing one.
''' </summary>
Public Class ProgramTests
    <Fact>
    Public Sub MainReadsTheConfiguredDevice()
        Dim fileName = Path.GetTempFileName(), output As New StringWriter()
        Assert.Equal(CCM_ERR_NONE, CcmOpen())
        Assert.Equal(CCM_ERR_NONE, CcmSetSampleRate(CCM_SAMPLERATE_25000))
        Assert.Equal(CCM_ERR_NONE, CcmSetFrequencyDomainBlockSize(CCM_FFT_BLOCKSIZE_512))
        Assert.Equal(CCM_ERR_NONE, CcmSaveConfiguration(New StringBuilder(fileName)))
        Assert.Equal(CCM_ERR_NONE, CcmClose())
        Console.SetOut(output)
        Assert.Equal(0, Program.Main({fileName}))
        Dim frequency = Text.RegularExpressions.Regex.Match(output.ToString(), "strongest frequency: ([\d.,]+) Hz").Groups(1).Value
        Assert.InRange(Double.Parse(frequency), 950, 1050)
        Assert.Equal(1, Program.Main({fileName & ".missing"}))
        Assert.Contains("CCM_ERR_UNABLE_TO_OPEN_CONFIG", output.ToString())
    End Sub
End Class
