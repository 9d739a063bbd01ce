Option Strict On
Option Explicit On


Namespace My.Resources
    
    '''<summary>
    '''  Clase de recurso fuertemente tipado, para buscar cadenas traducidas, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),  _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>  _
    Friend Module Resources
        
        Private resourceMan As Global.System.Resources.ResourceManager
        
        Private resourceCulture As Global.System.Globalization.CultureInfo
        
        '''<summary>
        '''  Devuelve la instancia de ResourceManager almacenada en caché utilizada por esta clase.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("MyLoDUpdater.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '''<summary>
        '''  Reemplaza la propiedad CurrentUICulture del subproceso actual para todas las
        '''  búsquedas de recursos mediante esta clase de recurso fuertemente tipado.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property
        
        Friend ReadOnly Property AreYouSure() As String
            Get
                Return ResourceManager.GetString("AreYouSure", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property cmbAll() As String
            Get
                Return ResourceManager.GetString("cmbAll", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property cmbChanged() As String
            Get
                Return ResourceManager.GetString("cmbChanged", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property cmbDefault() As String
            Get
                Return ResourceManager.GetString("cmbDefault", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property cmbNone() As String
            Get
                Return ResourceManager.GetString("cmbNone", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ConnectYourPhone() As String
            Get
                Return ResourceManager.GetString("ConnectYourPhone", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property DDBBLoadedOk() As String
            Get
                Return ResourceManager.GetString("DDBBLoadedOk", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ErrDDBB() As String
            Get
                Return ResourceManager.GetString("ErrDDBB", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ErrDDBBInUse() As String
            Get
                Return ResourceManager.GetString("ErrDDBBInUse", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ErrDDBBNotFound() As String
            Get
                Return ResourceManager.GetString("ErrDDBBNotFound", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ErrNoImages() As String
            Get
                Return ResourceManager.GetString("ErrNoImages", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ErrSendingData() As String
            Get
                Return ResourceManager.GetString("ErrSendingData", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ErrWrongUpdater() As String
            Get
                Return ResourceManager.GetString("ErrWrongUpdater", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ErrXML() As String
            Get
                Return ResourceManager.GetString("ErrXML", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Image() As String
            Get
                Return ResourceManager.GetString("Image", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ImageNotFound() As String
            Get
                Return ResourceManager.GetString("ImageNotFound", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property LoadDDBB() As String
            Get
                Return ResourceManager.GetString("LoadDDBB", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property LoadDDBBBefore() As String
            Get
                Return ResourceManager.GetString("LoadDDBBBefore", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property LoadingDDBB() As String
            Get
                Return ResourceManager.GetString("LoadingDDBB", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property LoadingXMLFile() As String
            Get
                Return ResourceManager.GetString("LoadingXMLFile", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property LoadXMLBefore() As String
            Get
                Return ResourceManager.GetString("LoadXMLBefore", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property LoadXMLFile() As String
            Get
                Return ResourceManager.GetString("LoadXMLFile", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property LocateAndLoad() As String
            Get
                Return ResourceManager.GetString("LocateAndLoad", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property PleaseWait() As String
            Get
                Return ResourceManager.GetString("PleaseWait", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Processing() As String
            Get
                Return ResourceManager.GetString("Processing", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property SendingData() As String
            Get
                Return ResourceManager.GetString("SendingData", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property SendingImage() As String
            Get
                Return ResourceManager.GetString("SendingImage", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property UpdateCancelled() As String
            Get
                Return ResourceManager.GetString("UpdateCancelled", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property UpdateCompleted() As String
            Get
                Return ResourceManager.GetString("UpdateCompleted", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property XMLLoadedOk() As String
            Get
                Return ResourceManager.GetString("XMLLoadedOk", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
