Option Strict On
Option Explicit On

Imports System

Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "2.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),  _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>  _
    Friend Module Resources
        
        Private resourceMan As Global.System.Resources.ResourceManager
        
        Private resourceCulture As Global.System.Globalization.CultureInfo
        
        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("lanroTra.Resources", GetType(Resources).Assembly)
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
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property AF1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("AF1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property AF2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("AF2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property AF3() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("AF3", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property AI1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("AI1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property AI2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("AI2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property AI3() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("AI3", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property AlarmOff_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("AlarmOff_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property AlarmOn_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("AlarmOn_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property APLeft() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("APLeft", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property APRight() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("APRight", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property AudioInOff_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("AudioInOff_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property AudioInOn_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("AudioInOn_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property avi_off() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("avi_off", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property avi_on() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("avi_on", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property b_1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("b_1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property b_2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("b_2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property b_b3() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("b_b3", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property b1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("b1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Bitrate_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Bitrate_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Brightness_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Brightness_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property CaptureFlash_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("CaptureFlash_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property CaptureOff_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("CaptureOff_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property CaptureOn_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("CaptureOn_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property cellphone_log() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("cellphone_log", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Contrast_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Contrast_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property EditOff_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("EditOff_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property EditOn_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("EditOn_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ex1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ex1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ex2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ex2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ex3() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ex3", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Far1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Far1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Far2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Far2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Far3() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Far3", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property gate32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("gate32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property GateOpen32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("GateOpen32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Hue_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Hue_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property IrisClose1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("IrisClose1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property IrisClose2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("IrisClose2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property IrisClose3() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("IrisClose3", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property IrisOpen1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("IrisOpen1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property IrisOpen2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("IrisOpen2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property IrisOpen3() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("IrisOpen3", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property IVA32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("IVA32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property lang_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("lang_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property logo() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("logo", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Mail24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Mail24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property MicOff_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("MicOff_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property MicOn_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("MicOn_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property MotionOff_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("MotionOff_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property MotionOn_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("MotionOn_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Near1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Near1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Near2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Near2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Near3() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Near3", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property NMD_B() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("NMD_B", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property PFS_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("PFS_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property PTZ_back() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("PTZ_back", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property PtzOff_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("PtzOff_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property PtzOn_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("PtzOn_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Resolution_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Resolution_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property s1_1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("s1_1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property s1_2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("s1_2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property s1_3() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("s1_3", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property s10_1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("s10_1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property s10_2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("s10_2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property s10_3() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("s10_3", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property s13_1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("s13_1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property s13_2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("s13_2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property s13_3() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("s13_3", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property s16_1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("s16_1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property s16_2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("s16_2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property s16_3() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("s16_3", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property s19_1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("s19_1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property s19_2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("s19_2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property s19_3() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("s19_3", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property s4_1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("s4_1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property s4_2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("s4_2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property s4_3() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("s4_3", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property s8_1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("s8_1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property s8_2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("s8_2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property s8_3() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("s8_3", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property s9_1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("s9_1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property s9_2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("s9_2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property s9_3() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("s9_3", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Saturation_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Saturation_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Sharpness() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Sharpness", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property slow_1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("slow_1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property slow_2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("slow_2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property slow_3() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("slow_3", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Srv32_On() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Srv32_On", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property TtlOutOff_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("TtlOutOff_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property TtlOutOn_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("TtlOutOn_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property VBar() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("VBar", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ViewFull() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ViewFull", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ViewNormal() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ViewNormal", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ZoomIn1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ZoomIn1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ZoomIn2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ZoomIn2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ZoomIn3() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ZoomIn3", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ZoomOut1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ZoomOut1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ZoomOut2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ZoomOut2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ZoomOut3() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ZoomOut3", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
