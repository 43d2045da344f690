' A one-way WPF value converter that picks black or white text to contrast with a background
' colour, given as a colour name or a "#" hex string. Results are cached in a shared dictionary
' keyed by the exact input string.
Option Explicit On

Imports System.Drawing
Imports System.Windows.Data

Public Class ColorSwapper
    Implements IValueConverter

    Private Shared moColors As New Dictionary(Of String, String)

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        Dim sTemp As String
        Try
            ' A Nothing value throws here and falls back to black.
            sTemp = value.ToString
        Catch ex As Exception
            Return "black"
        End Try
        Return GetTextForegroundColour(sTemp)

    End Function

    Public Shared Function GetTextForegroundColour(ByVal value As String) As String
        Dim sTemp As String
        Try
            sTemp = value.ToString
        Catch ex As Exception
            Return "black"
        End Try
        If moColors.ContainsKey(sTemp) = True Then
            Return moColors(sTemp)
        End If

        Dim oColour As Color
        Dim sCol As String
        If sTemp.IndexOf("#") = -1 Then
            Try
                ' Color.FromName does not throw for unknown names; it returns zero components, so
                ' they end up white.
                oColour = Color.FromName(sTemp)

            Catch ex As Exception
                moColors.Add(sTemp, "black")
                Return "black"
            End Try
        Else
            Try

                sCol = sTemp.Substring(1)

                ' Keeps the last six hex digits, so "#FF336699" drops its alpha and becomes
                ' "336699".
                If sCol.Length > 6 Then
                    sCol = sCol.Substring(sCol.Length - 6)
                End If
                oColour = System.Drawing.Color.FromArgb(CInt("&H" + sCol))

            Catch ex As Exception
                moColors.Add(sTemp, "black")
                Return "black"
            End Try
        End If

        Dim nRed As Decimal = oColour.R
        Dim nGreen As Decimal = oColour.G
        Dim nBlue As Decimal = oColour.B
        ' Weighted brightness from 0 to 255: pure red gives about 139, which is below 167 and gets
        ' white; yellow gives about 240 and gets black.
        Dim nBrightness As Decimal = Math.Sqrt(0.299 * nRed * nRed + 0.587 * nGreen * nGreen + 0.114 * nBlue * nBlue)
        If nBrightness < 167 Then
            moColors.Add(sTemp, "white")
            Return "white"
        Else
            moColors.Add(sTemp, "black")
            Return "black"
        End If

    End Function

    ''' <summary>
    ''' Conversion back is not supported.
    ''' </summary>
    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotSupportedException()
    End Function
End Class
