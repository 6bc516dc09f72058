' Formats a nullable TimeSpan as HH:mm using total hours, so spans of 24 hours or more are not
' wrapped into days.
Namespace norbeno.Extensiones
    Public Module TimeSpanExtensions
        ''' <summary>
        ''' Convierte de TimeSpan a string de HH:mm
        ''' </summary>
        ''' <param name="ts"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        <Runtime.CompilerServices.Extension()>
        Public Function TimeSpanAHoraString(ts As TimeSpan?) As String
            ' Nothing and a zero span both fall through to "00:00".
            If Not ts Is Nothing AndAlso ts.Value.Ticks <> 0 Then
                If ts.Value.TotalMinutes < 0 Then
                    ' Fix truncates the total hours toward zero. For example, -90 minutes gives
                    ' hours 1 and minutes 30, so the result is "-01:30".
                    Return "-" & Fix(Math.Abs(ts.Value.TotalHours)).ToString.PadLeft(2, "0") & ":" & Math.Abs(ts.Value.Minutes).ToString.PadLeft(2, "0")
                Else
                    Return Fix(Math.Abs(ts.Value.TotalHours)).ToString.PadLeft(2, "0") & ":" & Math.Abs(ts.Value.Minutes).ToString.PadLeft(2, "0")
                End If

            Else
                Return "00:00"
            End If
        End Function
    End Module

End Namespace
