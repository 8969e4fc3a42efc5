Option Strict On
Option Explicit On

Imports System

Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "16.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),  _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>  _
    Friend Module Resources
        
        Private resourceMan As Global.System.Resources.ResourceManager
        
        Private resourceCulture As Global.System.Globalization.CultureInfo
        
        '''<summary>
        '''  ritorna l'istanza della classe ResourceManager nella cache utilizzata da tale classe.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("TeldeNor.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '''<summary>
        '''  Esegue l'override della proprietà CurrentUICulture del thread corrente per tutte le
        '''  ricerche di risorse eseguite utilizzando questa classe di risorse fortemente tipizzata.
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
        
        Friend ReadOnly Property Apri_lettore_vuoto() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Apri_lettore_vuoto", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Chiudi_lettore_vuoto() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Chiudi_lettore_vuoto", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Estrai_campione_chiudi() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Estrai_campione_chiudi", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property francese() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("francese", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property inglese() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("inglese", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Inserisci_campione_chiudi() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Inserisci_campione_chiudi", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property italiano() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("italiano", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Lettore_aperto() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Lettore_aperto", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Lettore_chiuso() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Lettore_chiuso", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Lettore_con_campione() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Lettore_con_campione", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property MappaFlashBillyOne() As String
            Get
                Return ResourceManager.GetString("MappaFlashBillyOne", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
