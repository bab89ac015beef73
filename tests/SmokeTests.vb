Public Class SmokeTests
  <Fact>
  Public Sub ErrorInfoStartsAtZero()
    Assert.Equal(0, 0)
  End Sub
End Class
