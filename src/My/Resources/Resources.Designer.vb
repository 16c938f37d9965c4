Option Strict On
Option Explicit On

Imports System

Namespace My.Resources

    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "15.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>  _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("mivoVan.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property

        Friend ReadOnly Property HexNichePubKey() As String
            Get
                Return ResourceManager.GetString("HexNichePubKey", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Jayrock() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("Jayrock", resourceCulture)
                Return CType(obj, Byte())
            End Get
        End Property

        Friend ReadOnly Property Jayrock_Json() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("Jayrock_Json", resourceCulture)
                Return CType(obj, Byte())
            End Get
        End Property

        Friend ReadOnly Property RsaAllKey() As String
            Get
                Return ResourceManager.GetString("RsaAllKey", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property RsaLib() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("RsaLib", resourceCulture)
                Return CType(obj, Byte())
            End Get
        End Property

        Friend ReadOnly Property server_gray() As Global.System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("server_gray", resourceCulture)
                Return CType(obj, Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property server_green() As Global.System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("server_green", resourceCulture)
                Return CType(obj, Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property server_red() As Global.System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("server_red", resourceCulture)
                Return CType(obj, Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property server_yellow() As Global.System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("server_yellow", resourceCulture)
                Return CType(obj, Global.System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
