' Stand-in for the COM class Scripting.Dictionary, which this machine does not have. CreateObject
' finds it by its ProgId; the program calls none of its members, so it is a plain .NET dictionary.
<System.Runtime.InteropServices.ProgId("Scripting.Dictionary")>
Public Class ScriptingDictionary
    Inherits Dictionary(Of Object, Object)
End Class
