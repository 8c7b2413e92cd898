Option Strict On
Option Explicit On

''' <summary>
''' Accessor of the Localization resource, one property per string name. The project does not
''' hold that resource, so reading a string fails at run time.
''' </summary>
<Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
Friend Module Localization

    Private resourceMan As Global.System.Resources.ResourceManager

    Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
        Get
            If Object.ReferenceEquals(resourceMan, Nothing) Then
                resourceMan = New Global.System.Resources.ResourceManager("RenleTro.Localization", GetType(Localization).Assembly)
            End If
            Return resourceMan
        End Get
    End Property

    Friend ReadOnly Property _1030049() As String
        Get
            Return ResourceManager.GetString("_1030049")
        End Get
    End Property

    Friend ReadOnly Property _1030369() As String
        Get
            Return ResourceManager.GetString("_1030369")
        End Get
    End Property

    Friend ReadOnly Property _1030379() As String
        Get
            Return ResourceManager.GetString("_1030379")
        End Get
    End Property

    Friend ReadOnly Property _1030380() As String
        Get
            Return ResourceManager.GetString("_1030380")
        End Get
    End Property

    Friend ReadOnly Property _1030381() As String
        Get
            Return ResourceManager.GetString("_1030381")
        End Get
    End Property

    Friend ReadOnly Property _1030388() As String
        Get
            Return ResourceManager.GetString("_1030388")
        End Get
    End Property

    Friend ReadOnly Property _1030389() As String
        Get
            Return ResourceManager.GetString("_1030389")
        End Get
    End Property

    Friend ReadOnly Property _1030391() As String
        Get
            Return ResourceManager.GetString("_1030391")
        End Get
    End Property

    Friend ReadOnly Property _1030392() As String
        Get
            Return ResourceManager.GetString("_1030392")
        End Get
    End Property

    Friend ReadOnly Property _1030393() As String
        Get
            Return ResourceManager.GetString("_1030393")
        End Get
    End Property

    Friend ReadOnly Property _1030394() As String
        Get
            Return ResourceManager.GetString("_1030394")
        End Get
    End Property

    Friend ReadOnly Property _1030395() As String
        Get
            Return ResourceManager.GetString("_1030395")
        End Get
    End Property

    Friend ReadOnly Property _1030396() As String
        Get
            Return ResourceManager.GetString("_1030396")
        End Get
    End Property

    Friend ReadOnly Property _1030397() As String
        Get
            Return ResourceManager.GetString("_1030397")
        End Get
    End Property

    Friend ReadOnly Property _1030398() As String
        Get
            Return ResourceManager.GetString("_1030398")
        End Get
    End Property

    Friend ReadOnly Property _1030399() As String
        Get
            Return ResourceManager.GetString("_1030399")
        End Get
    End Property

    Friend ReadOnly Property _1030400() As String
        Get
            Return ResourceManager.GetString("_1030400")
        End Get
    End Property

    Friend ReadOnly Property _1030402() As String
        Get
            Return ResourceManager.GetString("_1030402")
        End Get
    End Property

    Friend ReadOnly Property _1030403() As String
        Get
            Return ResourceManager.GetString("_1030403")
        End Get
    End Property

    Friend ReadOnly Property _1030404() As String
        Get
            Return ResourceManager.GetString("_1030404")
        End Get
    End Property

    Friend ReadOnly Property _1030455() As String
        Get
            Return ResourceManager.GetString("_1030455")
        End Get
    End Property

    Friend ReadOnly Property _1030457() As String
        Get
            Return ResourceManager.GetString("_1030457")
        End Get
    End Property

    Friend ReadOnly Property _1030458() As String
        Get
            Return ResourceManager.GetString("_1030458")
        End Get
    End Property

    Friend ReadOnly Property _1030459() As String
        Get
            Return ResourceManager.GetString("_1030459")
        End Get
    End Property

    Friend ReadOnly Property _1030460() As String
        Get
            Return ResourceManager.GetString("_1030460")
        End Get
    End Property

    Friend ReadOnly Property _1030461() As String
        Get
            Return ResourceManager.GetString("_1030461")
        End Get
    End Property

    Friend ReadOnly Property _1030462() As String
        Get
            Return ResourceManager.GetString("_1030462")
        End Get
    End Property

    Friend ReadOnly Property _1030463() As String
        Get
            Return ResourceManager.GetString("_1030463")
        End Get
    End Property

    Friend ReadOnly Property _1030464() As String
        Get
            Return ResourceManager.GetString("_1030464")
        End Get
    End Property

    Friend ReadOnly Property _1030465() As String
        Get
            Return ResourceManager.GetString("_1030465")
        End Get
    End Property

    Friend ReadOnly Property _1030466() As String
        Get
            Return ResourceManager.GetString("_1030466")
        End Get
    End Property

    Friend ReadOnly Property _1030467() As String
        Get
            Return ResourceManager.GetString("_1030467")
        End Get
    End Property

    Friend ReadOnly Property _1030469() As String
        Get
            Return ResourceManager.GetString("_1030469")
        End Get
    End Property

    Friend ReadOnly Property _1030470() As String
        Get
            Return ResourceManager.GetString("_1030470")
        End Get
    End Property

    Friend ReadOnly Property _1030471() As String
        Get
            Return ResourceManager.GetString("_1030471")
        End Get
    End Property

    Friend ReadOnly Property _1030485() As String
        Get
            Return ResourceManager.GetString("_1030485")
        End Get
    End Property

    Friend ReadOnly Property _1030510() As String
        Get
            Return ResourceManager.GetString("_1030510")
        End Get
    End Property

End Module
