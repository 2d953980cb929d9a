Namespace Connection
Partial Public Class SettingsWindow
    Inherits System.Windows.Window
    
    '''<summary>
    '''ThisConnectionSettingsWindow Name Field
    '''</summary>
    Friend WithEvents ThisConnectionSettingsWindow As Global.GaldeLio.MyriadPlayoutRemote6.Connection.SettingsWindow
    
    '''<summary>
    '''PlayoutViaRESPasswordBox Name Field
    '''</summary>
    Friend WithEvents PlayoutViaRESPasswordBox As Global.Telerik.Windows.Controls.RadPasswordBox
    
    '''<summary>
    '''EditVuSettingsButton Name Field
    '''</summary>
    Friend WithEvents EditVuSettingsButton As Global.System.Windows.Controls.Button
    
    '''<summary>
    '''OkButton Name Field
    '''</summary>
    Friend WithEvents OkButton As Global.System.Windows.Controls.Button
    
    '''<summary>
    '''CancelButton Name Field
    '''</summary>
    Friend WithEvents CancelButton As Global.System.Windows.Controls.Button
End Class
End Namespace
