Imports SlimDX.Direct3D9

''' <summary>
''' A control that owns a Direct3D 9 device drawing into its window. The device is made with the
''' window handle and released with it; Process resets it when the control's size or the
''' multisample type has changed since the last reset.
''' </summary>
Friend Class Direct3DControl
    Inherits UserControl

    Public Manager As Direct3D
    Public D3DDevice As Device
    Public Adapter As Integer = 0
    Public DeviceType As DeviceType = DeviceType.Hardware
    Public PresentParameters As PresentParameters
    Private NeedsReset As Boolean = False

    Public Property Multisample As MultisampleType
        Get
            Return If(PresentParameters Is Nothing, MultisampleType.None, PresentParameters.Multisample)
        End Get
        Set(Value As MultisampleType)
            If PresentParameters Is Nothing OrElse PresentParameters.Multisample = Value Then Return
            PresentParameters.Multisample = Value
            NeedsReset = True
        End Set
    End Property

    Public ReadOnly Property MultisampleQuality As Integer
        Get
            Return If(PresentParameters Is Nothing, 0, PresentParameters.MultisampleQuality)
        End Get
    End Property

    Protected Overrides Sub OnHandleCreated(e As EventArgs)
        MyBase.OnHandleCreated(e)
        If DesignMode Then Return
        Manager = New Direct3D()
        PresentParameters = New PresentParameters With {.BackBufferWidth = Math.Max(1, ClientSize.Width), .BackBufferHeight = Math.Max(1, ClientSize.Height)}
        D3DDevice = New Device(Manager, Adapter, DeviceType, Handle, CreateFlags.HardwareVertexProcessing, PresentParameters)
        OnDeviceReset(True)
    End Sub

    Protected Overrides Sub OnHandleDestroyed(e As EventArgs)
        If D3DDevice IsNot Nothing Then
            OnDeviceLost(True)
            D3DDevice.Dispose() : D3DDevice = Nothing
            Manager.Dispose() : Manager = Nothing
        End If
        MyBase.OnHandleDestroyed(e)
    End Sub

    ''' <summary>
    ''' Makes the device ready to draw a frame; False when there is none (no handle yet, or in
    ''' the designer).
    ''' </summary>
    Public Function Process() As Boolean
        If D3DDevice Is Nothing Then Return False
        Dim Width As Integer = Math.Max(1, ClientSize.Width), Height As Integer = Math.Max(1, ClientSize.Height)
        If NeedsReset OrElse PresentParameters.BackBufferWidth <> Width OrElse PresentParameters.BackBufferHeight <> Height Then
            OnDeviceLost(False)
            PresentParameters.BackBufferWidth = Width : PresentParameters.BackBufferHeight = Height
            D3DDevice.Reset(PresentParameters)
            NeedsReset = False
            OnDeviceReset(False)
        End If
        Return True
    End Function

    Public Sub Present()
        D3DDevice.Present()
    End Sub

    ''' <summary>
    ''' Called once the device is made (Initialise) or reset: states and resources are set here.
    ''' </summary>
    Protected Overridable Sub OnDeviceReset(Initialise As Boolean)
    End Sub

    ''' <summary>
    ''' Called before a reset, and before the device is released (Uninitialise).
    ''' </summary>
    Protected Overridable Sub OnDeviceLost(Uninitialise As Boolean)
    End Sub
End Class
