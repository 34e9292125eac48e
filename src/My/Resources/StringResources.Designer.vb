Namespace My.Resources

    '''<summary>
    '''  Clase de recurso fuertemente tipado, para buscar cadenas traducidas, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Friend Class StringResources

        Private Shared resourceMan As Global.System.Resources.ResourceManager

        Private Shared resourceCulture As Global.System.Globalization.CultureInfo

        Friend Sub New()
            MyBase.New()
        End Sub

        '''<summary>
        '''  Devuelve la instancia de ResourceManager almacenada en caché utilizada por esta clase.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("MELDAREL.Device.StringResources", GetType(StringResources).Assembly)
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
        Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        Friend Shared ReadOnly Property Accion() As String
            Get
                Return ResourceManager.GetString("Accion", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Activar() As String
            Get
                Return ResourceManager.GetString("Activar", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ActivarEMG() As String
            Get
                Return ResourceManager.GetString("ActivarEMG", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ActivarEMGZona() As String
            Get
                Return ResourceManager.GetString("ActivarEMGZona", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property aLa() As String
            Get
                Return ResourceManager.GetString("aLa", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property aLaIP() As String
            Get
                Return ResourceManager.GetString("aLaIP", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property aLasZonas() As String
            Get
                Return ResourceManager.GetString("aLasZonas", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property aLaZona() As String
            Get
                Return ResourceManager.GetString("aLaZona", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property aTodasLasZonas() As String
            Get
                Return ResourceManager.GetString("aTodasLasZonas", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CambiarVolumen() As String
            Get
                Return ResourceManager.GetString("CambiarVolumen", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Comando() As String
            Get
                Return ResourceManager.GetString("Comando", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ComandoRS485() As String
            Get
                Return ResourceManager.GetString("ComandoRS485", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ComandoRS485PA() As String
            Get
                Return ResourceManager.GetString("ComandoRS485PA", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ComandoRS485VA() As String
            Get
                Return ResourceManager.GetString("ComandoRS485VA", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ComandoUDP() As String
            Get
                Return ResourceManager.GetString("ComandoUDP", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DecibeliosUnidad() As String
            Get
                Return ResourceManager.GetString("DecibeliosUnidad", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Desactivar() As String
            Get
                Return ResourceManager.GetString("Desactivar", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DesactivarEMG() As String
            Get
                Return ResourceManager.GetString("DesactivarEMG", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DesactivarEMGZona() As String
            Get
                Return ResourceManager.GetString("DesactivarEMGZona", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DeshacerCambios() As String
            Get
                Return ResourceManager.GetString("DeshacerCambios", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property EjecutarAcciones() As String
            Get
                Return ResourceManager.GetString("EjecutarAcciones", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property enLaFuente() As String
            Get
                Return ResourceManager.GetString("enLaFuente", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property enLasFuentes() As String
            Get
                Return ResourceManager.GetString("enLasFuentes", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property enLasZonas() As String
            Get
                Return ResourceManager.GetString("enLasZonas", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property enLaZona() As String
            Get
                Return ResourceManager.GetString("enLaZona", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property enTodasLasFuentes() As String
            Get
                Return ResourceManager.GetString("enTodasLasFuentes", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property enTodasLasZonas() As String
            Get
                Return ResourceManager.GetString("enTodasLasZonas", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Enviar() As String
            Get
                Return ResourceManager.GetString("Enviar", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property EstablecerMute() As String
            Get
                Return ResourceManager.GetString("EstablecerMute", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property EstablecerVolumen() As String
            Get
                Return ResourceManager.GetString("EstablecerVolumen", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FinAlertarZona() As String
            Get
                Return ResourceManager.GetString("FinAlertarZona", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FinEvacuarZona() As String
            Get
                Return ResourceManager.GetString("FinEvacuarZona", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Fuente() As String
            Get
                Return ResourceManager.GetString("Fuente", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Fuentes() As String
            Get
                Return ResourceManager.GetString("Fuentes", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GPIO() As String
            Get
                Return ResourceManager.GetString("GPIO", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Hora() As String
            Get
                Return ResourceManager.GetString("Hora", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Indefinidamente() As String
            Get
                Return ResourceManager.GetString("Indefinidamente", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property IniAlertarZona() As String
            Get
                Return ResourceManager.GetString("IniAlertarZona", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property IniEvacuarZona() As String
            Get
                Return ResourceManager.GetString("IniEvacuarZona", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property IP() As String
            Get
                Return ResourceManager.GetString("IP", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property LDAaudiotech() As String
            Get
                Return ResourceManager.GetString("LDAaudiotech", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Minuto() As String
            Get
                Return ResourceManager.GetString("Minuto", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property MSGplayer() As String
            Get
                Return ResourceManager.GetString("MSGplayer", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NA() As String
            Get
                Return ResourceManager.GetString("NA", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NoASCII() As String
            Get
                Return ResourceManager.GetString("NoASCII", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Override() As String
            Get
                Return ResourceManager.GetString("Override", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PlayerSlot() As String
            Get
                Return ResourceManager.GetString("PlayerSlot", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PTTmic() As String
            Get
                Return ResourceManager.GetString("PTTmic", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Puerto() As String
            Get
                Return ResourceManager.GetString("Puerto", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property QuitarMute() As String
            Get
                Return ResourceManager.GetString("QuitarMute", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ReproducirMsg() As String
            Get
                Return ResourceManager.GetString("ReproducirMsg", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Retardo() As String
            Get
                Return ResourceManager.GetString("Retardo", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property RS485() As String
            Get
                Return ResourceManager.GetString("RS485", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Rutar() As String
            Get
                Return ResourceManager.GetString("Rutar", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property RutarFuente() As String
            Get
                Return ResourceManager.GetString("RutarFuente", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Salida() As String
            Get
                Return ResourceManager.GetString("Salida", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Segundo() As String
            Get
                Return ResourceManager.GetString("Segundo", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Todas() As String
            Get
                Return ResourceManager.GetString("Todas", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property UDP() As String
            Get
                Return ResourceManager.GetString("UDP", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property UpdatingACSI() As String
            Get
                Return ResourceManager.GetString("UpdatingACSI", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property UpdatingCobranetBroadcast() As String
            Get
                Return ResourceManager.GetString("UpdatingCobranetBroadcast", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property UpdatingCobranetSources() As String
            Get
                Return ResourceManager.GetString("UpdatingCobranetSources", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property UpdatingEvents() As String
            Get
                Return ResourceManager.GetString("UpdatingEvents", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property UpdatingExtraInfo() As String
            Get
                Return ResourceManager.GetString("UpdatingExtraInfo", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property UpdatingFlexnetConfig() As String
            Get
                Return ResourceManager.GetString("UpdatingFlexnetConfig", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property UpdatingGeneralConfig() As String
            Get
                Return ResourceManager.GetString("UpdatingGeneralConfig", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property UpdatingInputChs() As String
            Get
                Return ResourceManager.GetString("UpdatingInputChs", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property UpdatingOutputChs() As String
            Get
                Return ResourceManager.GetString("UpdatingOutputChs", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property UpdatingOverrides() As String
            Get
                Return ResourceManager.GetString("UpdatingOverrides", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property UpdatingVCCs() As String
            Get
                Return ResourceManager.GetString("UpdatingVCCs", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property UpdatingZoneGains() As String
            Get
                Return ResourceManager.GetString("UpdatingZoneGains", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property UpdatingZonesGeneralConfig() As String
            Get
                Return ResourceManager.GetString("UpdatingZonesGeneralConfig", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Y() As String
            Get
                Return ResourceManager.GetString("Y", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Zona() As String
            Get
                Return ResourceManager.GetString("Zona", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Zonas() As String
            Get
                Return ResourceManager.GetString("Zonas", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
