''' <summary>
''' Exposes metadata of the executing assembly by building a new AssemblyInfo wrapper on every read
''' of Info.
''' </summary>
Public Class Application

    <Global.System.Diagnostics.DebuggerHiddenAttribute()> _
    Friend ReadOnly Property Info() As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        Get
            Return New Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(Global.System.Reflection.Assembly.GetExecutingAssembly)
        End Get
    End Property

End Class
