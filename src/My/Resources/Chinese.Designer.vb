Option Strict On
Option Explicit On

Imports System

Namespace My.Resources
    
    '''<summary>
    '''  一个强类型的资源类，用于查找本地化的字符串等。
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "15.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>  _
    Friend Class Chinese
        
        Private Shared resourceMan As Global.System.Resources.ResourceManager
        
        Private Shared resourceCulture As Global.System.Globalization.CultureInfo
        
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")>  _
        Friend Sub New()
            MyBase.New
        End Sub
        
        '''<summary>
        '''  返回此类使用的缓存的 ResourceManager 实例。
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("mivoVan.Chinese", GetType(Chinese).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '''<summary>
        '''  使用此强类型资源类，为所有资源查找
        '''  重写当前线程的 CurrentUICulture 属性。
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property
        
        Friend Shared ReadOnly Property strBhdComeSoon() As String
            Get
                Return ResourceManager.GetString("strBhdComeSoon", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property strBhdPortOccupied() As String
            Get
                Return ResourceManager.GetString("strBhdPortOccupied", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property strBhdProgress() As String
            Get
                Return ResourceManager.GetString("strBhdProgress", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property strBhdYetFinish() As String
            Get
                Return ResourceManager.GetString("strBhdYetFinish", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property strBurstPortOccupied() As String
            Get
                Return ResourceManager.GetString("strBurstPortOccupied", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property strBurstProgress() As String
            Get
                Return ResourceManager.GetString("strBurstProgress", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property strConfErr() As String
            Get
                Return ResourceManager.GetString("strConfErr", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property strDay() As String
            Get
                Return ResourceManager.GetString("strDay", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property strDLExceed() As String
            Get
                Return ResourceManager.GetString("strDLExceed", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property strForceScan() As String
            Get
                Return ResourceManager.GetString("strForceScan", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property strForged() As String
            Get
                Return ResourceManager.GetString("strForged", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property strForgeText() As String
            Get
                Return ResourceManager.GetString("strForgeText", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property strForgeTitle() As String
            Get
                Return ResourceManager.GetString("strForgeTitle", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property strHeartbeat() As String
            Get
                Return ResourceManager.GetString("strHeartbeat", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property strHour() As String
            Get
                Return ResourceManager.GetString("strHour", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property strInvalidLic() As String
            Get
                Return ResourceManager.GetString("strInvalidLic", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property strMinAsk() As String
            Get
                Return ResourceManager.GetString("strMinAsk", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property strMinute() As String
            Get
                Return ResourceManager.GetString("strMinute", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property strNetworkMiners() As String
            Get
                Return ResourceManager.GetString("strNetworkMiners", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property strNicNotFound() As String
            Get
                Return ResourceManager.GetString("strNicNotFound", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property strPlural() As String
            Get
                Return ResourceManager.GetString("strPlural", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property strSecond() As String
            Get
                Return ResourceManager.GetString("strSecond", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property strSelectNic() As String
            Get
                Return ResourceManager.GetString("strSelectNic", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property strTodayDL() As String
            Get
                Return ResourceManager.GetString("strTodayDL", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property strTodayForged() As String
            Get
                Return ResourceManager.GetString("strTodayForged", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property strTray() As String
            Get
                Return ResourceManager.GetString("strTray", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property strVer() As String
            Get
                Return ResourceManager.GetString("strVer", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property strWarnAppPulseText1() As String
            Get
                Return ResourceManager.GetString("strWarnAppPulseText1", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property strWarnAppPulseText2() As String
            Get
                Return ResourceManager.GetString("strWarnAppPulseText2", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property strWarnAppPulseTitle1() As String
            Get
                Return ResourceManager.GetString("strWarnAppPulseTitle1", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property strWarnAppPulseTitle2() As String
            Get
                Return ResourceManager.GetString("strWarnAppPulseTitle2", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property strWarnAppText1() As String
            Get
                Return ResourceManager.GetString("strWarnAppText1", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property strWarnAppText2() As String
            Get
                Return ResourceManager.GetString("strWarnAppText2", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property strWarnAppTitle1() As String
            Get
                Return ResourceManager.GetString("strWarnAppTitle1", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property strWarnAppTitle2() As String
            Get
                Return ResourceManager.GetString("strWarnAppTitle2", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property strWarnDiskSlowText1() As String
            Get
                Return ResourceManager.GetString("strWarnDiskSlowText1", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property strWarnDiskSlowTitle1() As String
            Get
                Return ResourceManager.GetString("strWarnDiskSlowTitle1", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property strWarnDiskText1() As String
            Get
                Return ResourceManager.GetString("strWarnDiskText1", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property strWarnDiskTitle1() As String
            Get
                Return ResourceManager.GetString("strWarnDiskTitle1", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property strWarnDLText1() As String
            Get
                Return ResourceManager.GetString("strWarnDLText1", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property strWarnDLText2() As String
            Get
                Return ResourceManager.GetString("strWarnDLText2", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property strWarnDLTitle1() As String
            Get
                Return ResourceManager.GetString("strWarnDLTitle1", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property strWarnDLTitle2() As String
            Get
                Return ResourceManager.GetString("strWarnDLTitle2", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property strWarnPoolPulseText1() As String
            Get
                Return ResourceManager.GetString("strWarnPoolPulseText1", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property strWarnPoolPulseText2() As String
            Get
                Return ResourceManager.GetString("strWarnPoolPulseText2", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property strWarnPoolPulseTitle1() As String
            Get
                Return ResourceManager.GetString("strWarnPoolPulseTitle1", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property strWarnPoolPulseTitle2() As String
            Get
                Return ResourceManager.GetString("strWarnPoolPulseTitle2", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
