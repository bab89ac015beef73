''' <summary>
''' The server's constants, read as Constants.name (this class in the server's namespace comes before
''' Microsoft.VisualBasic.Constants).
''' </summary>
Friend Class Constants
    Public Const cintCimeraSystemMaxErrorLevel As Integer = ZalvaRen.Cimera.Common.ReturnCodeLevels.cintCimeraSystemMaxErrorLevel
End Class
