Imports GaldeLio.MyriadPlayoutRemote6
Imports System.ComponentModel
Imports System.Windows.Media
Imports System.Windows
Imports System.Xml
Imports System.Xml.Linq
Imports System.Xml.XPath

Namespace Global.GaldeLio

    ''' <summary>
    ''' Provides a collection of utility functions for reading, writing, and manipulating XML data,
    ''' including extension methods for working with XDocument and XElement elements, as well as functions for
    ''' converting between .NET types and XElement representations.
    ''' </summary>
    ''' <remarks>
    ''' These functions are designed to simplify common XML operations, such as reading values from XElement
    ''' elements, setting values, and converting between different data types and XML representations. It is recommended to use
    ''' these methods when working with XML data to ensure consistency and reduce boilerplate code.
    ''' </remarks>
    Friend Module XmlFn

#Region "XML Value Read Functions"

        ''' <summary>
        ''' Reads a string value from an XElement, returning a default value if the element is not found or parsing fails.
        ''' </summary>
        ''' <param name="parent">The parent XElement to search within.</param>
        ''' <param name="valueName">The name of the element to read the value from.</param>
        ''' <param name="defaultValue">The default value to return if the element is not found or parsing fails.</param>
        ''' <returns>The value of the element as a string, or the default value if not found.</returns>
        ''' <remarks>
        ''' This function is useful for safely reading string values from XElement elements without worrying about exceptions.
        ''' </remarks>
        <Runtime.CompilerServices.Extension>
        Public Function ReadXmlValue(parent As XElement, valueName As XName, defaultValue As String) As String
            ' A null parent returns defaultValue, so lookups on missing parents can be chained.
            If parent Is Nothing Then Return defaultValue

            Try
                ' Element matches the full XName, namespace included, and takes the first match.
                ' Value joins the text of all descendants, so an empty element returns "" rather
                ' than defaultValue.
                Dim el As XElement = parent.Element(valueName)
                If el Is Nothing Then Return defaultValue
                Return el.Value
            Catch ex As Exception
                Return defaultValue
            End Try
        End Function

        ''' <summary>
        ''' Reads a value from an XElement, supporting various types including enums, TimeSpan, Guid, Color, Thickness, GridLength, and more.
        ''' </summary>
        ''' <typeparam name="T">The type of value to read, which must be a struct.</typeparam>
        ''' <param name="parent">The parent XElement to search within.</param>
        ''' <param name="valueName">The name of the element to read the value from.</param>
        ''' <param name="defaultValue">The default value to return if the element is not found or parsing fails.</param>
        ''' <returns>The value of the element as the specified type, or the default value if not found.</returns>
        ''' <remarks>
        ''' This function is designed to handle common types and provides robust parsing for various types.
        ''' It is recommended to use this function when reading values from XElement elements.
        ''' </remarks>
        <System.Runtime.CompilerServices.Extension()>
        Public Function ReadXmlValue(Of T As Structure)(parent As XElement, valueName As XName, defaultValue As T) As T
            ' A null parent returns defaultValue instead of throwing.
            If parent Is Nothing Then Return defaultValue

            ' Every failure below, whether a bad format or a failed cast, is caught and turned
            ' into defaultValue.
            Try
                Dim el As XElement = parent.Element(valueName)
                If el Is Nothing Then Return defaultValue

                If GetType(T).IsEnum Then
                    Dim result As New T
                    ' TryParse ignores case and also accepts numeric text, so "5" succeeds even
                    ' when no member has that value. Names joined by commas combine flag values.
                    If [Enum].TryParse(Of T)(el.Value, True, result) Then
                        Return result
                    End If
                    Return defaultValue
                End If

                If GetType(T) Is GetType(TimeSpan) Then
                    ' TimeSpanConverter parses with TimeSpan.Parse rules, so the "c" text written
                    ' by ToXElement reads back unchanged.
                    Return DirectCast(TypeDescriptor.GetConverter(GetType(T)).ConvertFromString(el.Value), T)
                End If

                If GetType(T) Is GetType(Guid) Then
                    Return DirectCast(TypeDescriptor.GetConverter(GetType(T)).ConvertFromString(el.Value), T)
                End If

                If GetType(T) Is GetType(Color) Then
                    ' ColorConverter accepts names such as "Red" and hex forms such as
                    ' "#FFFF0000". The boxed result is unboxed to Color.
                    Return DirectCast(ColorConverter.ConvertFromString(el.Value), T)
                End If

                If GetType(T) Is GetType(Thickness) Then
                    ' ThicknessConverter accepts one, two or four numbers: "5" for all sides, or
                    ' "1,2,3,4" for left, top, right and bottom. The text is read invariantly, as
                    ' ToXElement writes it.
                    Return DirectCast(TypeDescriptor.GetConverter(GetType(T)).ConvertFromInvariantString(el.Value), T)
                End If

                If GetType(T) Is GetType(GridLength) Then
                    ' GridLengthConverter accepts "Auto", star values such as "2*", or a plain
                    ' pixel count such as "120", read invariantly, as ToXElement writes it.
                    Return DirectCast(TypeDescriptor.GetConverter(GetType(T)).ConvertFromInvariantString(el.Value), T)
                End If

                If GetType(T) Is GetType(Integer) Then
                    ' A blank Integer value is written back into the element as "0", so the
                    ' caller's XML changes and the method returns 0 rather than defaultValue.
                    If String.IsNullOrWhiteSpace(el.Value) Then el.Value = "0"
                    Return CTypeDynamic(Of T)(el.Value)
                End If

                ' CTypeDynamic applies Visual Basic conversion rules. Text that cannot convert
                ' throws and the Catch returns defaultValue. Numeric text is read as a number and
                ' then rounded, so "12.6" read as Integer gives 13.
                Return CTypeDynamic(Of T)(el.Value)
            Catch ex As Exception
                Return defaultValue
            End Try
        End Function

#End Region

#Region "XML Setting Read Functions"

        ''' <summary>
        ''' Reads a setting from an XDocument using an XPath-like syntax, supporting various types including enums, TimeSpan, Guid, and Color.
        ''' </summary>
        ''' <typeparam name="T">The type of the setting to read.</typeparam>
        ''' <param name="settingsXml">The XDocument containing the settings.</param>
        ''' <param name="settingPath">The XPath-like path to the setting element.</param>
        ''' <param name="defaultValue">The default value to return if the setting is not found or parsing fails.</param>
        ''' <returns>The value of the setting as the specified type, or the default value if not found.</returns>
        ''' <remarks>
        ''' This function is useful for reading settings from XML configuration files or documents.
        ''' It supports various types and handles parsing errors gracefully.
        ''' </remarks>
        <Runtime.CompilerServices.Extension>
        Public Function ReadSettingFromXml(Of T As Structure)(settingsXml As XDocument, settingPath As String, defaultValue As T) As T
            If settingsXml Is Nothing Then Return defaultValue

            Try
                ' The XPath is evaluated from the root element, so paths start below it: for
                ' <Settings><Audio><Volume>, pass "Audio/Volume". A document without a root throws
                ' here and the Catch returns defaultValue.
                Dim el As XElement = settingsXml.Root.XPathSelectElement(settingPath)
                If el Is Nothing Then Return defaultValue

                ' Same enum rules as ReadXmlValue: case is ignored and numeric text is accepted.
                If GetType(T).IsEnum Then
                    Dim result As New T
                    If [Enum].TryParse(Of T)(el.Value, True, result) Then
                        Return result
                    End If
                    Return defaultValue
                End If

                If GetType(T) Is GetType(TimeSpan) Then
                    Return DirectCast(TypeDescriptor.GetConverter(GetType(T)).ConvertFromString(el.Value), T)
                End If

                If GetType(T) Is GetType(Guid) Then
                    Return DirectCast(TypeDescriptor.GetConverter(GetType(T)).ConvertFromString(el.Value), T)
                End If

                If GetType(T) Is GetType(Color) Then
                    Return DirectCast(ColorConverter.ConvertFromString(el.Value), T)
                End If

                ' This overload has no Integer branch, so blank Integer text fails to convert and
                ' returns defaultValue instead of 0.
                Return CTypeDynamic(Of T)(el.Value)
            Catch ex As Exception
                Return defaultValue
            End Try
        End Function

        ''' <summary>
        ''' Reads a setting from an XElement using an XPath-like syntax, supporting various types including enums, TimeSpan, Guid, and Color.
        ''' </summary>
        ''' <typeparam name="T">The type of the setting to read.</typeparam>
        ''' <param name="settingsXml">The XElement containing the settings.</param>
        ''' <param name="settingPath">The XPath-like path to the setting element.</param>
        ''' <param name="defaultValue">The default value to return if the setting is not found or parsing fails.</param>
        ''' <returns>The value of the setting as the specified type, or the default value if not found.</returns>
        ''' <remarks>
        ''' This function is useful for reading settings from XML configuration files or documents.
        ''' It supports various types and handles parsing errors gracefully.
        ''' </remarks>
        <Runtime.CompilerServices.Extension>
        Public Function ReadSettingFromXml(Of T As Structure)(settingsXml As XElement, settingPath As String, defaultValue As T) As T
            If settingsXml Is Nothing Then Return defaultValue

            Try
                ' The path is evaluated against this element and the first match in document order
                ' wins. Unprefixed names in the path only match elements without a namespace. An
                ' invalid expression throws XPathException, which also ends in defaultValue.
                Dim el As XElement = settingsXml.XPathSelectElement(settingPath)
                If el Is Nothing Then Return defaultValue

                ' Same enum rules as ReadXmlValue: case is ignored and numeric text is accepted.
                If GetType(T).IsEnum Then
                    Dim result As New T
                    If [Enum].TryParse(Of T)(el.Value, True, result) Then
                        Return result
                    End If
                    Return defaultValue
                End If

                If GetType(T) Is GetType(TimeSpan) Then
                    Return DirectCast(TypeDescriptor.GetConverter(GetType(T)).ConvertFromString(el.Value), T)
                End If

                If GetType(T) Is GetType(Guid) Then
                    Return DirectCast(TypeDescriptor.GetConverter(GetType(T)).ConvertFromString(el.Value), T)
                End If

                If GetType(T) Is GetType(Color) Then
                    ' Whitespace-only text is treated as missing and returns defaultValue before
                    ' ColorConverter sees it.
                    If String.IsNullOrWhiteSpace(el.Value) Then Return defaultValue
                    Return DirectCast(ColorConverter.ConvertFromString(el.Value), T)
                End If

                If GetType(T) Is GetType(Integer) Then
                    ' As in ReadXmlValue, blank Integer text is stored back into the element as
                    ' "0" and read as 0, not defaultValue.
                    If String.IsNullOrWhiteSpace(el.Value) Then el.Value = "0"
                    Return CTypeDynamic(Of T)(el.Value)
                End If

                ' Visual Basic conversion rules apply here, and failures return defaultValue.
                Return CTypeDynamic(Of T)(el.Value)
            Catch ex As Exception
                Return defaultValue
            End Try
        End Function

        ''' <summary>
        ''' Reads a string setting from an XDocument using an XPath-like syntax.
        ''' </summary>
        ''' <param name="settingsXml">The XDocument containing the settings.</param>
        ''' <param name="settingPath">The XPath-like path to the setting element.</param>
        ''' <param name="defaultValue">The default value to return if the setting is not found or parsing fails.</param>
        ''' <returns>The value of the setting as a string, or the default value if not found.</returns>
        ''' <remarks>
        ''' This function is useful for reading string settings from XML configuration files or documents.
        ''' It handles parsing errors gracefully.
        ''' </remarks>
        <Runtime.CompilerServices.Extension>
        Public Function ReadSettingFromXml(settingsXml As XDocument, settingPath As String, defaultValue As String) As String
            If settingsXml Is Nothing Then Return defaultValue

            Try
                Dim el As XElement = settingsXml.Root.XPathSelectElement(settingPath)
                If el Is Nothing Then Return defaultValue
                ' The string passes through unchanged, and an empty element yields "" rather than
                ' defaultValue.
                Return el.Value
            Catch ex As Exception
                Return defaultValue
            End Try
        End Function

        ''' <summary>
        ''' Reads a string setting from an XElement using an XPath-like syntax.
        ''' </summary>
        ''' <param name="settingsXml">The XElement containing the settings.</param>
        ''' <param name="settingPath">The XPath-like path to the setting element.</param>
        ''' <param name="defaultValue">The default value to return if the setting is not found or parsing fails.</param>
        ''' <returns>The value of the setting as a string, or the default value if not found.</returns>
        ''' <remarks>
        ''' This function is useful for reading string settings from XML configuration files or documents.
        ''' It handles parsing errors gracefully.
        ''' </remarks>
        <Runtime.CompilerServices.Extension>
        Public Function ReadSettingFromXml(settingsXml As XElement, settingPath As String, defaultValue As String) As String
            If settingsXml Is Nothing Then Return defaultValue

            Try
                Dim el As XElement = settingsXml.XPathSelectElement(settingPath)
                If el Is Nothing Then Return defaultValue
                Return el.Value
            Catch ex As Exception
                Return defaultValue
            End Try
        End Function

#End Region

#Region "Extension methods for XElement"

        ''' <summary>
        ''' Gets an existing element with the specified name, or creates it if it doesn't exist.
        ''' </summary>
        ''' <param name="source">The parent XElement to search within.</param>
        ''' <param name="nodeName">The name of the element to get or create.</param>
        ''' <returns>The XElement with the specified name, or a new one if it was not found.</returns>
        <System.Runtime.CompilerServices.Extension>
        Public Function GetOrCreateElement(source As XElement, nodeName As XName) As XElement
            ' A null source yields Nothing instead of throwing, so chained calls have to check the
            ' result.
            If source Is Nothing Then Return Nothing

            ' If several children share the name, the first is reused. A missing child is appended
            ' as the last child, so the caller's tree changes.
            Dim el As XElement = source.Elements(nodeName).FirstOrDefault()
            If el Is Nothing Then
                el = New XElement(nodeName)
                source.Add(el)
            End If

            Return el
        End Function

#End Region

#Region "Namespace-agnostic element matching"
        ''' <summary>
        ''' Get all child elements of the collection based on LocalName in any namespace.
        ''' </summary>
        <System.Runtime.CompilerServices.Extension()>
        Public Function ElementsAnyNs(Of T As XContainer)(source As IEnumerable(Of T), localName As String) As IEnumerable(Of XElement)
            ' Elements on a sequence returns the children of every container in document order.
            ' Only LocalName is compared, so <a:Item> and <Item> both match.
            Return source.Elements.Where(Function(e) e.Name.LocalName = localName)
        End Function

        ''' <summary>
        ''' Get the first child element of the collection with the specified LocalName, regardless of namespace
        ''' </summary>
        <System.Runtime.CompilerServices.Extension()>
        Public Function ElementAnyNs(Of T As XContainer)(source As IEnumerable(Of T), localName As String) As XElement
            ' Returns the first match across all containers in order, or Nothing.
            Return source.Elements.Where(Function(e) e.Name.LocalName = localName).FirstOrDefault()
        End Function

        ''' <summary>
        ''' Get all the child elements of the XElement with the specified LocalName, regardless of namespace
        ''' </summary>
        <System.Runtime.CompilerServices.Extension>
        Public Function ElementsAnyNs(source As XElement, localName As String) As IEnumerable(Of XElement)
            Return source.Elements.Where(Function(e) e.Name.LocalName = localName)
        End Function

        ''' <summary>
        ''' Get the first child element of the XElement with the specified LocalName, regardless of namespace
        ''' </summary>
        <System.Runtime.CompilerServices.Extension>
        Public Function ElementAnyNs(source As XElement, localName As String) As XElement
            ' Returns the first child whose LocalName matches in any namespace, or Nothing.
            Return source.Elements.Where(Function(e) e.Name.LocalName = localName).FirstOrDefault()
        End Function
#End Region

#Region "ToXElement methods"
        ''' <summary>
        ''' Converts a boolean value into an XElement with the specified node name.
        ''' </summary>
        ''' <param name="value">The boolean value to represent.</param>
        ''' <param name="nodeName">The name of the XElement to create.</param>
        ''' <returns>An XElement containing the value, or nothing if the node name is null or blank.</returns>
        <System.Runtime.CompilerServices.Extension>
        Public Function ToXElement(value As Boolean, nodeName As XName) As XElement
            ' A missing name returns Nothing, which XElement.Add ignores, so the child is dropped
            ' instead of failing.
            If nodeName Is Nothing OrElse String.IsNullOrWhiteSpace(nodeName.LocalName) Then Return Nothing

            ' LINQ to XML formats the value with XmlConvert, so Booleans are written as lowercase
            ' "true" or "false".
            Return New XElement(nodeName, value)
        End Function

        ''' <summary>
        ''' Converts an integer value into an XElement with the specified node name.
        ''' </summary>
        ''' <param name="value">The integer to represent.</param>
        ''' <param name="nodeName">The name of the XElement to create.</param>
        ''' <returns>An XElement containing the value, or nothing if the node name is null or blank.</returns>
        <System.Runtime.CompilerServices.Extension>
        Public Function ToXElement(value As Integer, nodeName As XName) As XElement
            If nodeName Is Nothing OrElse String.IsNullOrWhiteSpace(nodeName.LocalName) Then Return Nothing

            Return New XElement(nodeName, value)
        End Function

        ''' <summary>
        ''' Converts a decimal value into an XElement with the specified node name.
        ''' </summary>
        ''' <param name="value">The decimal to represent.</param>
        ''' <param name="nodeName">The name of the XElement to create.</param>
        ''' <returns>An XElement containing the value, or nothing if the node name is null or blank.</returns>
        <System.Runtime.CompilerServices.Extension>
        Public Function ToXElement(value As Decimal, nodeName As XName) As XElement
            If nodeName Is Nothing OrElse String.IsNullOrWhiteSpace(nodeName.LocalName) Then Return Nothing

            Return New XElement(nodeName, value)
        End Function

        ''' <summary>
        ''' Converts a short value into an XElement with the specified node name.
        ''' </summary>
        ''' <param name="value">The short to represent.</param>
        ''' <param name="nodeName">The name of the XElement to create.</param>
        ''' <returns>An XElement containing the value, or nothing if the node name is null or blank.</returns>
        <System.Runtime.CompilerServices.Extension>
        Public Function ToXElement(value As Short, nodeName As XName) As XElement
            If nodeName Is Nothing OrElse String.IsNullOrWhiteSpace(nodeName.LocalName) Then Return Nothing

            Return New XElement(nodeName, value)
        End Function

        ''' <summary>
        ''' Converts a single value into an XElement with the specified node name.
        ''' </summary>
        ''' <param name="value">The single to represent.</param>
        ''' <param name="nodeName">The name of the XElement to create.</param>
        ''' <returns>An XElement containing the value, or nothing if the node name is null or blank.</returns>
        <System.Runtime.CompilerServices.Extension>
        Public Function ToXElement(value As Single, nodeName As XName) As XElement
            If nodeName Is Nothing OrElse String.IsNullOrWhiteSpace(nodeName.LocalName) Then Return Nothing

            ' XmlConvert formatting is culture-invariant, so 1.5 is always written as "1.5".
            Return New XElement(nodeName, value)
        End Function

        ''' <summary>
        ''' Converts a double value into an XElement with the specified node name.
        ''' </summary>
        ''' <param name="value">The double to represent.</param>
        ''' <param name="nodeName">The name of the XElement to create.</param>
        ''' <returns>An XElement containing the value, or nothing if the node name is null or blank.</returns>
        <System.Runtime.CompilerServices.Extension>
        Public Function ToXElement(value As Double, nodeName As XName) As XElement
            If nodeName Is Nothing OrElse String.IsNullOrWhiteSpace(nodeName.LocalName) Then Return Nothing

            ' XmlConvert formatting is culture-invariant: 1.5 is written as "1.5" and
            ' PositiveInfinity as "INF".
            Return New XElement(nodeName, value)
        End Function

        ''' <summary>
        ''' Converts a TimeSpan value into an XElement with the specified node name.
        ''' </summary>
        ''' <param name="value">The TimeSpan to represent.</param>
        ''' <param name="nodeName">The name of the XElement to create.</param>
        ''' <returns>An XElement containing the TimeSpan value formatted as "c", or nothing if the node name is null.</returns>
        <System.Runtime.CompilerServices.Extension>
        Public Function ToXElement(value As TimeSpan, nodeName As XName) As XElement
            If nodeName Is Nothing Then Return Nothing

            ' "c" is the invariant constant format. For example, 1 day 2 h 3 min 4 s becomes
            ' "1.02:03:04" and 90 minutes becomes "01:30:00".
            Return New XElement(nodeName, value.ToString("c"))
        End Function

        ''' <summary>
        ''' Converts a DateTime value into an XElement with the specified node name.
        ''' </summary>
        ''' <param name="value">The DateTime to represent.</param>
        ''' <param name="nodeName">The name of the XElement to create.</param>
        ''' <returns>An XElement containing the DateTime value formatted in ISO 8601 format, or nothing if the value is default (DateTime.MinValue).</returns>
        <System.Runtime.CompilerServices.Extension>
        Public Function ToXElement(value As DateTime, nodeName As XName) As XElement
            ' MinValue means "not set", so no element is produced for it.
            If value = DateTime.MinValue Then Return Nothing

            ' Utc mode converts Local values to UTC and the text ends in "Z".
            Return New XElement(nodeName, XmlConvert.ToString(value, XmlDateTimeSerializationMode.Utc))
        End Function

        ''' <summary>
        ''' Converts a Thickness value into an XElement with the specified node name.
        ''' </summary>
        ''' <param name="value">The Thickness to represent.</param>
        ''' <param name="nodeName">The name of the XElement to create.</param>
        ''' <returns>An XElement containing the Thickness value as a string.</returns>
        <System.Runtime.CompilerServices.Extension>
        Public Function ToXElement(value As System.Windows.Thickness, nodeName As XName) As XElement
            ' Thickness text is left, top, right and bottom separated by commas, such as
            ' "1,2,3,4", which ReadXmlValue parses back.
            Return New XElement(nodeName, value.ToString())
        End Function

        ''' <summary>
        ''' Converts a GridLength value into an XElement with the specified node name.
        ''' </summary>
        ''' <param name="value">The GridLength to represent.</param>
        ''' <param name="nodeName">The name of the XElement to create.</param>
        ''' <returns>An XElement containing the GridLength value as a string.</returns>
        <System.Runtime.CompilerServices.Extension>
        Public Function ToXElement(value As System.Windows.GridLength, nodeName As XName) As XElement
            ' GridLength text is "Auto", a star value such as "2*", or a pixel number.
            ' ReadXmlValue accepts the same forms.
            Return New XElement(nodeName, value.ToString())
        End Function

        ''' <summary>
        ''' Converts a Color value into an XElement with the specified node name.
        ''' </summary>
        ''' <param name="value">The Color to represent.</param>
        ''' <param name="nodeName">The name of the XElement to create.</param>
        ''' <returns>An XElement containing the Color value as a string.</returns>
        <System.Runtime.CompilerServices.Extension>
        Public Function ToXElement(value As System.Windows.Media.Color, nodeName As XName) As XElement
            ' Color text has the form #AARRGGBB; for example, Colors.Red gives "#FFFF0000", which
            ' ColorConverter reads back.
            Return New XElement(nodeName, value.ToString)
        End Function

        ''' <summary>
        ''' Converts a nullable Color value into an XElement with the specified node name.
        ''' </summary>
        ''' <param name="value">The nullable Color value to represent.</param>
        ''' <param name="nodeName">The name of the XElement to create.</param>
        ''' <returns>An XElement containing the Color value as a string, or nothing if the value is null.</returns>
        <System.Runtime.CompilerServices.Extension>
        Public Function ToXElement(value As System.Windows.Media.Color?, nodeName As XName) As XElement
            If Not value.HasValue Then Return Nothing

            ' Nullable ToString defers to the Color, so the text matches the non-nullable
            ' overload.
            Return New XElement(nodeName, value.ToString)
        End Function

        ''' <summary>
        ''' Converts a Brush object into an XElement with the specified node name.
        ''' </summary>
        ''' <param name="value">The Brush object to represent.</param>
        ''' <param name="nodeName">The name of the XElement to create.</param>
        ''' <returns>An XElement containing the string representation of the Brush, or nothing if the value is null.</returns>
        <System.Runtime.CompilerServices.Extension>
        Public Function ToXElement(value As System.Windows.Media.Brush, nodeName As XName) As XElement
            If value Is Nothing Then Return Nothing

            ' For a SolidColorBrush the text is its colour, such as "#FFFF0000".
            Return New XElement(nodeName, value.ToString())
        End Function

        ''' <summary>
        ''' Strips all control characters from a string, except carriage returns and line feeds.
        ''' </summary>
        <System.Runtime.CompilerServices.Extension()>
        Public Function StripUnicodeCharacters(inputValue As String) As String
            ' Whitespace-only input yields "", not the original text.
            If String.IsNullOrWhiteSpace(inputValue) Then Return ""

            ' Only CR and LF survive among control characters. Tab is removed, so "A" & vbTab &
            ' "B" & vbCrLf becomes "AB" & vbCrLf. Most control characters are not allowed in XML
            ' 1.0 and would fail when the element is written.
            Return New String(inputValue.Where(Function(c As Char) c = vbCr OrElse c = vbLf OrElse Not Char.IsControl(c)).ToArray)
        End Function

        ''' <summary>
        ''' Converts a string value into an XElement with the specified node name.
        ''' </summary>
        ''' <param name="value">The string value to represent.</param>
        ''' <param name="nodeName">The name of the XElement to create.</param>
        ''' <returns>An XElement containing the string value, or nothing if the value is null or whitespace.</returns>
        <System.Runtime.CompilerServices.Extension()>
        Public Function ToXElement(value As String, nodeName As XName) As XElement
            ' Nothing passed to XElement.Add is ignored, so a blank value leaves no child element
            ' at all.
            If String.IsNullOrWhiteSpace(value) Then Return Nothing

            ' Stripping runs after the blank check, so text made only of control characters still
            ' produces an element, with empty content.
            value = StripUnicodeCharacters(value)

            Return New XElement(nodeName, value)
        End Function

        ''' <summary>
        ''' Converts a string value into an XElement with the specified node name, and adds the provided attributes.
        ''' </summary>
        ''' <param name="value">The string value to represent.</param>
        ''' <param name="nodeName">The name of the XElement to create.</param>
        ''' <param name="attributes">The attributes to add to the XElement.</param>
        ''' <returns>An XElement containing the string value, or nothing if the value is null or whitespace.</returns>
        <System.Runtime.CompilerServices.Extension()>
        Public Function ToXElement(value As String, nodeName As XName, ParamArray attributes() As XAttribute) As XElement
            If String.IsNullOrWhiteSpace(value) Then Return Nothing

            value = StripUnicodeCharacters(value)

            Dim result As New XElement(nodeName, value)

            ' On a new element this only adds the attributes. Nothing entries are skipped, and two
            ' attributes with the same name throw.
            result.ReplaceAttributes(attributes)

            Return result
        End Function

        ''' <summary>
        ''' Converts a string value into an XElement with the specified node name containing CData.
        ''' </summary>
        ''' <param name="value">The string value to represent.</param>
        ''' <param name="nodeName">The name of the XElement to create.</param>
        ''' <returns>An XElement containing the string value wrapped in CData, or nothing if the value is null or whitespace.</returns>
        <System.Runtime.CompilerServices.Extension()>
        Public Function ToXElementCData(value As String, nodeName As XName) As XElement
            If String.IsNullOrWhiteSpace(value) Then Return Nothing

            value = StripUnicodeCharacters(value)

            ' CDATA keeps the text unescaped in the output, and readers still get it through
            ' Value.
            Return New XElement(nodeName, New XCData(value))
        End Function

        ''' <summary>
        ''' Converts a string value into an XElement with the specified node name and CData content, adding the provided attributes.
        ''' </summary>
        ''' <param name="value">The string value to represent.</param>
        ''' <param name="nodeName">The name of the XElement to create.</param>
        ''' <param name="attributes">The XAttribute objects to add to the XElement.</param>
        ''' <returns>An XElement containing the string value wrapped in CData, or nothing if the value is null or whitespace.</returns>
        <System.Runtime.CompilerServices.Extension()>
        Public Function ToXElementCData(value As String, nodeName As XName, ParamArray attributes() As XAttribute) As XElement
            If String.IsNullOrWhiteSpace(value) Then Return Nothing

            value = StripUnicodeCharacters(value)

            Dim result As New XElement(nodeName, New XCData(value))

            result.ReplaceAttributes(attributes)

            Return result
        End Function

        ''' <summary>
        ''' Converts an enum value into an XElement with the specified node name.
        ''' </summary>
        ''' <param name="value">The enum value to represent.</param>
        ''' <param name="nodeName">The name of the XElement to create.</param>
        ''' <returns>An XElement containing the string representation of the enum value.</returns>
        <System.Runtime.CompilerServices.Extension()>
        Public Function ToXElement(value As [Enum], nodeName As XName) As XElement
            ' ToString writes the member name, a comma list for combined flags, or a number for an
            ' unnamed value. The enum branch of ReadXmlValue reads all of these back.
            Return New XElement(nodeName, value.ToString())
        End Function
#End Region

        ''' <summary>
        ''' Returns the innerXML of an XElement
        ''' </summary>
        ''' <param name="el">The XElement</param>
        ''' <returns>The string containing the inner XML as string</returns>
        Public Function InnerXML(el As XElement) As String
            Using reader As XmlReader = el.CreateReader()
                ' MoveToContent positions the reader on the element itself, so ReadInnerXml
                ' returns the markup of its children without the element's own tags. An element
                ' with no content gives "".
                reader.MoveToContent()
                Return reader.ReadInnerXml()
            End Using
        End Function

    End Module

End Namespace
