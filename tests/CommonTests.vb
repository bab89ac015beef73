Imports ZalvaRen.Cimera.Common

''' <summary>
''' The Common jobs that run without the server: the client settings file and the field-rule
''' expressions that item jobs rest on.
''' </summary>
Public Class CommonTests

  <Fact>
  Public Sub SettingsFileIsSavedAndLoadedBack()
    Dim strFileName As String = "CimeraTests-" & Guid.NewGuid.ToString("N") & ".xml"
    Dim zSettings As New CimeraSettings(strFileName)
    zSettings.SetString("Server", "127.0.0.1")
    zSettings.SetInteger("Port", 8731)
    zSettings.SetBoolean("Remember", True)
    Dim zErr As New ErrorInfo
    Try
      Assert.Equal(0, zSettings.SaveSettings(zErr))

      Dim zLoaded As New CimeraSettings(strFileName)
      Assert.Equal(0, zLoaded.LoadSettings(zErr, False))
      Assert.Equal("127.0.0.1", zLoaded.GetString("server", ""))
      Assert.Equal(8731, zLoaded.GetInteger("Port", 0))
      Assert.True(zLoaded.GetBoolean("Remember", False))
    Finally
      IO.File.Delete(zSettings.SettingsFileName_WriteToFile)
    End Try

    ' A missing file is an error unless the caller tolerates it.
    Dim zMissing As New CimeraSettings("CimeraTests-missing.xml")
    Assert.Equal(0, zMissing.LoadSettings(New ErrorInfo, True))
    Assert.True(zMissing.LoadSettings(New ErrorInfo, False) > 4)
  End Sub

  <Fact>
  Public Sub FieldRuleExpressionsEvaluate()
    Using zEvaluator As New ExpressionEvaluator(Nothing, Nothing)
      Assert.True(zEvaluator.EvaluateToBoolean("IF('high' = 'High', 1 < 2, FALSE)"))
      Assert.False(zEvaluator.EvaluateToBoolean("'FALSE'"))
      Assert.Equal("Server A", zEvaluator.EvaluateToString("'Server ' + 'A'"))
      Assert.Equal(New DateTime(2026, 12, 15), zEvaluator.EvaluateToDateTime("'2026-12-15'").Date)
      Assert.Throws(Of ExpressionEvaluatorException)(Function() zEvaluator.EvaluateToBoolean("1 < < 2"))
      ' A field with no value yet counts as empty.
      Dim zValues As New FieldDataCollection
      zValues.Add(New FieldData("FLD:ANOTE", Nothing))
      Assert.True(zEvaluator.EvaluateToBoolean(ReferenceResolver.ResolveForEvaluation("[THIS] = ''", Nothing, "FLD:ANOTE", False, Nothing, Nothing, zValues)))
    End Using
  End Sub

End Class
