''' <summary>Script engine handed to the entities at Init (no scripts are installed: type only).</summary>
Public Class INT__SCRIPT

End Class
