' Stand-in for the maker's text and XML helpers (GaldeLio.Common5), written from this program's
' calls: splitting lines, reading the command line, and the settings file's XML.
Imports System.Globalization
Imports System.Runtime.CompilerServices
Imports System.Xml.Linq

Namespace Global.GaldeLio.Common5
    Public Module TextFunctions
        ''' <summary>
        ''' The section'th piece (from 0) of line, split by separator, looking from position (a
        ''' zero-based index). position comes back as the index just past the separator that ends
        ''' the piece, or 0 when no separator follows it.
        ''' </summary>
        Public Function ParseLine(line As String, section As Integer, separator As String, ByRef position As Integer, trim As Boolean, Optional ignoreCase As Boolean = False) As String
            Dim comparison = If(ignoreCase, StringComparison.OrdinalIgnoreCase, StringComparison.Ordinal)
            Dim start = position
            Dim finish = line.IndexOf(separator, start, comparison)
            For i = 1 To section
                If finish < 0 Then
                    position = 0
                    Return ""
                End If
                start = finish + separator.Length
                finish = line.IndexOf(separator, start, comparison)
            Next
            position = If(finish < 0, 0, finish + separator.Length)
            Dim piece = If(finish < 0, line.Substring(start), line.Substring(start, finish - start))
            Return If(trim, piece.Trim(), piece)
        End Function

        ''' <summary>The value that follows name and separator in text, up to terminator; "" when absent.</summary>
        Public Function GetStringSection2(text As String, name As String, separator As String, caseSensitive As Boolean, terminator As String, trim As Boolean) As String
            Dim comparison = If(caseSensitive, StringComparison.Ordinal, StringComparison.OrdinalIgnoreCase)
            Dim start = text.IndexOf(name & separator, comparison)
            If start < 0 Then Return ""
            start += (name & separator).Length
            Dim finish = text.IndexOf(terminator, start, comparison)
            Dim value = If(finish < 0, text.Substring(start), text.Substring(start, finish - start))
            Return If(trim, value.Trim(), value)
        End Function

        <Extension>
        Public Function ToInvariantString(Of T As IConvertible)(value As T) As String
            Return value.ToString(CultureInfo.InvariantCulture)
        End Function

        Public Function IsInRange(value As Double, minimum As Double, maximum As Double) As Boolean
            Return value >= minimum AndAlso value <= maximum
        End Function

        Public Function ToRange(value As Double, minimum As Double, maximum As Double) As Double
            Return Math.Min(Math.Max(value, minimum), maximum)
        End Function

        <Extension>
        Public Sub AddRange(Of T)(collection As ICollection(Of T), items As IEnumerable(Of T))
            For Each item In items
                collection.Add(item)
            Next
        End Sub
    End Module

    Public Module XmlFunctions
        ''' <summary>The child element name of parent as a T; defaultValue when it is missing or unreadable.</summary>
        Public Function ReadSettingFromXml(Of T)(parent As XElement, name As String, defaultValue As T) As T
            Dim element = parent.Element(name)
            If element Is Nothing Then Return defaultValue
            Try
                If GetType(T).IsEnum Then Return DirectCast([Enum].Parse(GetType(T), element.Value, True), T)
                Return DirectCast(Convert.ChangeType(element.Value, GetType(T), CultureInfo.InvariantCulture), T)
            Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is ArgumentException OrElse TypeOf ex Is OverflowException
                Return defaultValue
            End Try
        End Function

        ''' <summary>An element holding value in XML's invariant form (an enum by its name).</summary>
        <Extension>
        Public Function ToXElement(Of T)(value As T, name As String) As XElement
            Return New XElement(name, value)
        End Function

        <Extension>
        Public Function GetOrCreateElement(parent As XElement, name As String) As XElement
            Dim element = parent.Element(name)
            If element Is Nothing Then
                element = New XElement(name)
                parent.Add(element)
            End If
            Return element
        End Function
    End Module
End Namespace
