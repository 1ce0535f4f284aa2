Imports System.IO
Imports System.Reflection
Imports Xunit

Public Class ParametersTests
    Implements IDisposable

    ' Loadparameters reads parameters.cfg next to the running exe.
    Private ReadOnly ParameterFile As String = Path.Combine(Path.GetDirectoryName(Assembly.GetEntryAssembly().Location), "parameters.cfg")

    <Fact>
    Public Sub Loadparameters_reads_the_values_by_position()
        ' The keys are written, but values are taken by line order, so this order must match the
        ' order Loadparameters reads.
        File.WriteAllLines(ParameterFile, {"applicationid=16", "inputverzeichnis=/daten/input", "temppfad=/daten/temp", "journaltimer=3",
                                           "mailabsender=edkb16@localhost", "mailserver=localhost", "deleteoriginal=1", "mailok=ok@localhost",
                                           "mailnok=nok@localhost", "gsf_configpath=/daten/gsf", "gsf_timer=2", "gsf_endung=.xml"})
        Dim parameters As New ClsParameters
        Assert.True(parameters.Loadparameters(), parameters.Meldung)
        Assert.Equal("16", parameters.ApplicationID)
        ' A backslash is appended to the input folder.
        Assert.Equal("/daten/input\", parameters.Inputverzeichnis)
        Assert.Equal("/daten/temp", parameters.TempPfad)
        ' journaltimer=3 gives 3 × 60 × 1000 = 180000 milliseconds; gsf_timer=2 gives 120000 the
        ' same way.
        Assert.Equal(180000, parameters.JournalTimer_Time)
        Assert.Equal(1, parameters.DeleteOriginalfiles)
        Assert.Equal("nok@localhost", parameters.MailAdresseNOK)
        Assert.Equal(120000, parameters.Prop_gsf_TimerInterval)
        Assert.Equal(".xml", parameters.Prop_gsf_ConfigDateiendung)
    End Sub

    <Fact>
    Public Sub Loadparameters_gives_False_and_the_reason_for_a_line_without_equals()
        ' The second line has no "=", so Loadparameters gives False and leaves a reason in
        ' Meldung.
        File.WriteAllLines(ParameterFile, {"applicationid=16", "inputverzeichnis"})
        Dim parameters As New ClsParameters
        Assert.False(parameters.Loadparameters())
        Assert.NotEmpty(parameters.Meldung)
    End Sub

    ''' <summary>
    ''' xUnit disposes the class after each test, so no test sees a parameters.cfg written by
    ''' another.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        File.Delete(ParameterFile)
    End Sub
End Class
