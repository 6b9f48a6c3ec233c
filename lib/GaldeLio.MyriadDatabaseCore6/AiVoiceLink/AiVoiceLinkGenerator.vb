Imports System.Speech.Synthesis

Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>What speaks a voice link's script: the voices it offers, and speech written to a wave file.</summary>
    Public MustInherit Class AiVoiceLinkGeneratorBase
        Public ReadOnly Property Settings As StationSettings.AiVoiceLinkSettingsClass

        Protected Sub New(settings As StationSettings.AiVoiceLinkSettingsClass)
            Me.Settings = settings
        End Sub

        ''' <summary>The voices the source offers, by locale.</summary>
        Public MustOverride Function GetAvailableVoicesAsync(refresh As Boolean, databaseName As String, stationId As Integer) As Task(Of ObjectResult(Of List(Of VoicesByLocale)))

        ''' <summary>Speaks the text in the voice (the station's when none is given) at the rate (Nothing: the station's) into the wave file.</summary>
        Public MustOverride Function GenerateSpeechAsync(text As String, voiceReference As String, voiceRate As Double?, waveFilename As String) As Task(Of BooleanResult)

        ''' <summary>The voice of that name (case ignored) in any locale; Nothing when there is none.</summary>
        Public Shared Function GetVoiceInfoByName(name As String, voicesByLocales As List(Of VoicesByLocale)) As VoiceInfo
            Return voicesByLocales?.SelectMany(Function(l) l.Voices).FirstOrDefault(Function(v) String.Equals(v.Name, name, StringComparison.InvariantCultureIgnoreCase))
        End Function
    End Class

    ''' <summary>Voice links spoken by the computer's own speech synthesis.</summary>
    Public Class LocalTtsVoiceLinkGenerator
        Inherits AiVoiceLinkGeneratorBase

        Public Sub New(settings As StationSettings.AiVoiceLinkSettingsClass)
            MyBase.New(settings)
        End Sub

        Public Overrides Function GetAvailableVoicesAsync(refresh As Boolean, databaseName As String, stationId As Integer) As Task(Of ObjectResult(Of List(Of VoicesByLocale)))
            Return Task.Run(Function()
                                Try
                                    Using synthesizer As New SpeechSynthesizer
                                        Dim voices = synthesizer.GetInstalledVoices().Where(Function(v) v.Enabled).Select(Function(v) v.VoiceInfo)
                                        Return New ObjectResult(Of List(Of VoicesByLocale))((From v In voices Group v By v.Culture.Name Into g = Group
                                                                                             Select New VoicesByLocale With {.Locale = Name, .Voices = g.Select(Function(x) New VoiceInfo With {.Name = x.Name, .Reference = x.Name}).ToList}).ToList)
                                    End Using
                                Catch ex As Exception
                                    Return New ObjectResult(Of List(Of VoicesByLocale))(ex)
                                End Try
                            End Function)
        End Function

        Public Overrides Function GenerateSpeechAsync(text As String, voiceReference As String, voiceRate As Double?, waveFilename As String) As Task(Of BooleanResult)
            Return Task.Run(Function()
                                Try
                                    Using synthesizer As New SpeechSynthesizer
                                        Dim voice = If(String.IsNullOrWhiteSpace(voiceReference), Settings.LocalVoiceReference, voiceReference)
                                        If Not String.IsNullOrWhiteSpace(voice) Then synthesizer.SelectVoice(voice)
                                        Dim rate = If(voiceRate, Settings.VoiceRate)
                                        ' The synthesizer's rate runs from -10 to 10 around 0 (normal); 2x is about 10.
                                        If rate > 0 Then synthesizer.Rate = CInt(Math.Max(-10, Math.Min(10, Math.Log(rate, 2) * 10)))
                                        synthesizer.SetOutputToWaveFile(waveFilename)
                                        synthesizer.Speak(text)
                                    End Using
                                    Return New BooleanResult(True)
                                Catch ex As Exception
                                    Return New BooleanResult(False, ex)
                                End Try
                            End Function)
        End Function
    End Class

    ''' <summary>Gives the generator of the station's voice source.</summary>
    Public NotInheritable Class AiVoiceLinkGeneratorFactory
        Private Sub New()
        End Sub

        ''' <summary>The station's generator; Nothing when its voice source has none here (no source, or a cloud service this program can't reach).</summary>
        Public Shared Function GetVoiceLinkGenerator(database As MyriadDatabase, stationId As Integer, settings As StationSettings.AiVoiceLinkSettingsClass) As AiVoiceLinkGeneratorBase
            Select Case settings?.VoiceSource
                Case StationSettings.AiVoiceLinkSettingsClass.VoiceSourceEnum.LocalTts
                    Return New LocalTtsVoiceLinkGenerator(settings)
                Case Else
                    Return Nothing
            End Select
        End Function
    End Class
End Namespace
