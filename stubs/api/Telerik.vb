' Stand-ins for Telerik's UI for ASP.NET AJAX controls that the page uses (Telerik's library is served by no
' registry here). RadScriptManager stands on ASP.NET's own ScriptManager; the others render what they hold.
Imports System.Web.UI

Namespace Telerik.Web.UI
    Public Class RadScriptManager
        Inherits ScriptManager
    End Class

    Public Class RadCodeBlock
        Inherits Control
    End Class

    Public Class RadAjaxManager
        Inherits Control
    End Class
End Namespace
