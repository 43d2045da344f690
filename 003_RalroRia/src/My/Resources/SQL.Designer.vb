Namespace My.Resources

    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "16.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Friend Class SQL

        Private Shared resourceMan As Global.System.Resources.ResourceManager

        Private Shared resourceCulture As Global.System.Globalization.CultureInfo

        Friend Sub New()
            MyBase.New()
        End Sub

        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("RalroRia.SQL", GetType(SQL).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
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

        Friend Shared ReadOnly Property ActionsForWorkType() As String
            Get
                Return ResourceManager.GetString("ActionsForWorkType", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property AdvancedMatterSearch() As String
            Get
                Return ResourceManager.GetString("AdvancedMatterSearch", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property AllHandlerList() As String
            Get
                Return ResourceManager.GetString("AllHandlerList", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ChangeDocumentName() As String
            Get
                Return ResourceManager.GetString("ChangeDocumentName", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CheckProc() As String
            Get
                Return ResourceManager.GetString("CheckProc", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Departments() As String
            Get
                Return ResourceManager.GetString("Departments", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DocumentClasses() As String
            Get
                Return ResourceManager.GetString("DocumentClasses", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property HandlerList() As String
            Get
                Return ResourceManager.GetString("HandlerList", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property MatterFromSubject() As String
            Get
                Return ResourceManager.GetString("MatterFromSubject", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property RecentMatterSearch() As String
            Get
                Return ResourceManager.GetString("RecentMatterSearch", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Settings() As String
            Get
                Return ResourceManager.GetString("Settings", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property UserPrompts() As String
            Get
                Return ResourceManager.GetString("UserPrompts", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property WorkTypes() As String
            Get
                Return ResourceManager.GetString("WorkTypes", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property WTWorkTypes() As String
            Get
                Return ResourceManager.GetString("WTWorkTypes", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
