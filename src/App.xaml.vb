' Keeps a shared IsActive flag in step with application activation and raises the shared
' ActiveChanged event with the new value each time focus switches.
Imports System.Windows
Class Application
    Public Delegate Sub ActiveChangedEventHandler(ByVal IsActive As Object)

    Public Shared IsActive As Boolean

    Public Shared Event ActiveChanged As ActiveChangedEventHandler

    Private Sub Application_Activated(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Activated
        IsActive = True
        ' The flag is set before raising, so handlers that read Application.IsActive see the same
        ' value they receive.
        RaiseEvent ActiveChanged(IsActive)
    End Sub

    Private Sub Application_Deactivated(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Deactivated
        IsActive = False
        RaiseEvent ActiveChanged(IsActive)
    End Sub

    Friend ReadOnly Property Info() As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        <DebuggerHidden()>
        Get
            Return New Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(System.Reflection.Assembly.GetExecutingAssembly())
        End Get
    End Property

End Class
