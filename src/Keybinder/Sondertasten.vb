' Declares a public class in the Keybinder namespace, with no members or behavior.
Imports System.Windows.Forms

Namespace Keybinder
Public Class Sondertasten
End Class
End Namespace
