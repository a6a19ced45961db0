' A singleton factory that recognises AIM hook tags among non-EPC tag data. Register adds the one
' shared instance to the base class's Factories collection. Creation checks the Gen2 protocol
' control word with AIMHook, then builds a hook. Which AFIs are accepted, and which URIs are
' recognised, both come from application settings.
Imports System.ServiceModel
Imports RenleTro.RFID.EPCglobal
Imports RenleTro.RFID.EPCglobal.TDS


Namespace RenleTro.GalaxyTRACK.AIM

    ''' <summary>
    ''' A non-EPC tag sub-factory for the AIM Global non-EPC tag data standard.
    ''' </summary>
    <CLSCompliant(False)>
    Public Class AIMHookFactory
        Inherits NonEPCTagSubFactory

#Region "Member Data"

        ''' <summary>
        ''' Built when the type initialises, so Instance and Register both hand out this same
        ''' object.
        ''' </summary>
        Protected Shared mInstance As AIMHookFactory = New AIMHookFactory()

#End Region

#Region "Constructors/Destructor/Shared Properties/Methods"

        ''' <summary>
        ''' Protected, so outside code cannot construct instances, though subclasses still can.
        ''' </summary>
        Protected Sub New()
        End Sub

        ' Restriction: Only allow callers to get the singleton instance.
        Public Shared ReadOnly Property Instance As AIMHookFactory
            Get
                Return mInstance
            End Get
        End Property

        ' Method: Register the singleton instance with the base class's Factories collection.
        Public Shared Sub Register()
            Factories.Add(mInstance)
        End Sub

#End Region

#Region "NonEPCTagFactory Overrides"

        ''' <summary>
        ''' Returns Nothing when AIMHook rejects the PC word or the built hook reports IsValid
        ''' false, so callers must check for Nothing.
        ''' </summary>
        Public Overrides Function Create(ByVal NumBits As Integer, ByVal Gen2PC As UInt16, ByVal EPCData As UInt16()) As RenleTro.RFID.EPCglobal.TDS.NonEPCTag
            If AIMHook.PCIsValid(Gen2PC) Then
                Dim Hook As AIMHook = AIMHook.Create(Gen2PC, EPCData)
                If Hook.IsValid Then
                    Return Hook
                End If
            End If
            Return Nothing
        End Function

        Public Overrides Function Create(ByVal Gen2PC As UInt16, ByVal EPCData As UInt16()) As RenleTro.RFID.EPCglobal.TDS.NonEPCTag
            ' Passes this factory and the AIM Global AFI to a four-argument Create overload.
            Return Create(Me, NonEPCTag.AFI_AIM_Global, Gen2PC, EPCData)
        End Function

        Public Overrides Function IsValidAFI(ByVal AFI As Byte) As Boolean
            Dim Result As Boolean = False
            ' Any AFI other than AIM Global falls to Case Else, so it is accepted whenever
            ' AFI_IAC_Enabled is true.
            Select Case (AFI)
                Case RFIDTagString.AFI_AIM_Global
                    Result = My.Settings.Default.AFI_AIM_Enabled
                Case Else
                    Result = My.Settings.Default.AFI_IAC_Enabled
            End Select
            Return Result
        End Function

        Public Overrides Function IsValidTagEncoding(ByVal Uri As String) As Boolean
            ' This is a substring test, so the configured marker may appear anywhere in the URI.
            Return Uri.Contains(My.Settings.Default.URI_HOOK_AIM)
        End Function

        Public Overrides Function ParseTagEncodingUri(ByVal Uri As String) As NonEPCTag
            Return AIMHook.ParseURI(Uri)
        End Function

#End Region

    End Class

End Namespace
