''' <summary>
''' Exposes CDynamicSQLBase from Library.Utils under this project's namespace without adding any
''' members.
''' </summary>
Public Class CDynamicSQL
    Inherits Library.Utils.CDynamicSQLBase

End Class
