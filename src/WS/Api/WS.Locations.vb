' Stores and reads lists of locations as string values in an HKCU key. Each value is named prefix
' plus "_location" plus three digits and holds "field0|field1", optionally followed by
' "|disabled". LoadFavoriteLocations fills a ListView with the two fields and a checked state,
' keeping each value name in the item's Tag, and SetFavoriteLocation writes a new value under the
' next free number. Remove and SetEnabledState then change one value by that name, and
' GetFavoriteLocations returns the second fields of enabled (or all) values. The loading, writing,
' removing and enabling methods turn exceptions inside their Try blocks into False.
Imports Microsoft.Win32
Imports Pelronor.Common.StringExtensions

Namespace WS.Api

    Public Class Locations

        ''' <summary>
        ''' Readers that pass this count split into at most three fields, so any further '|'
        ''' characters stay inside the third field.
        ''' </summary>
        Public Const FavoriteFieldCount As Integer = 3
        Public Shared ReadOnly FavoriteDelimiter() As Char = {"|"c}
        ''' <summary>
        ''' Foreground colors for enabled and disabled ListView items.
        ''' </summary>
        Public Shared ReadOnly EnabledColor As Color = System.Drawing.Color.Black
        Public Shared ReadOnly DisabledColor As Color = System.Drawing.Color.DimGray

        ''' <summary>
        ''' Loads locations from the given key into the given listview
        ''' </summary>
        Public Shared Function LoadFavoriteLocations(ByRef listView As ListView, _
                                                     registryKeyName As String, _
                                                     prefix As String) As Boolean
            ' A missing key makes OpenSubKey return Nothing, so GetValueNames throws; that is
            ' swallowed here and False is returned.
            Dim k As RegistryKey = Nothing
            Try
                k = Registry.CurrentUser.OpenSubKey(registryKeyName, False)
                ' Matches names such as prefix_location000, ignoring case and requiring exactly
                ' three digits.
                Dim keyPrefix = prefix & "_location"

                ' A Nothing listView returns False before any value is read; Finally still closes
                ' the key.
                If listView IsNot Nothing Then
                    If listView.Items.Count > 0 Then
                        listView.Items.Clear()
                    End If
                Else
                    Return False
                End If

                For Each valueName As String In k.GetValueNames
                    If System.Text.RegularExpressions.Regex.IsMatch(valueName, "^" & keyPrefix & "\d\d\d$", System.Text.RegularExpressions.RegexOptions.IgnoreCase) Then
                        Dim regValue As String = CStr(k.GetValue(valueName, Nothing))
                        Dim split() As String = Nothing

                        If Not regValue.IsLogicallyEmpty Then
                            ' "C:\Walls|Walls" gives two parts and an enabled, checked item, while
                            ' "C:\Walls|Walls|Disabled" gives a gray, unchecked one, since case is
                            ' ignored. A value with no '|' gives one part and is skipped.
                            split = regValue.Split(FavoriteDelimiter, FavoriteFieldCount)

                            If split.Count >= 2 Then  '2 or 3
                                Dim item = New ListViewItem(New String() {split(0), split(1)})

                                If split.Length = FavoriteFieldCount AndAlso split(2).ToLower = "disabled" Then
                                    item.ForeColor = DisabledColor
                                    item.Checked = False
                                Else
                                    item.ForeColor = EnabledColor
                                    item.Checked = True
                                End If

                                ' Tag keeps the registry value name, the form Remove and
                                ' SetEnabledState take as their value argument.
                                item.Tag = valueName

                                listView.Items.Add(item)
                            End If
                        End If
                    End If
                Next
                ' True once every matching value has been read.
                Return True
            Catch ex As Exception

            Finally
                If k IsNot Nothing Then k.Close()
            End Try
            Return False
        End Function

        ''' <summary>
        ''' Setting the favorite location
        ''' </summary>
        Public Shared Function SetFavoriteLocation(registryKeyName As String, _
                                                   prefix As String, _
                                                   value As String) As Boolean
            Try
                ' When IsLogicallyEmpty holds for value, the key is never opened and False is
                ' returned.
                If Not value.IsLogicallyEmpty Then
                    ' Opened writable; a missing key yields Nothing, and the next call throws into
                    ' the Catch, returning False.
                    Dim k As RegistryKey = Registry.CurrentUser.OpenSubKey(registryKeyName, True)
                    Dim nextKeyName = prefix & "_location"
                    Dim counter As Integer = 0

                    ' The new suffix starts at the number of matching names and moves past taken
                    ' ones: with _location000 and _location001 present, the value is written as
                    ' _location002; with _location000 and _location002, as _location003.
                    For Each valueName As String In k.GetValueNames
                        If System.Text.RegularExpressions.Regex.IsMatch(valueName, "^" & nextKeyName & "\d\d\d$", System.Text.RegularExpressions.RegexOptions.IgnoreCase) Then
                            counter = counter + 1
                        End If
                    Next
                    While k.GetValue(nextKeyName & counter.ToString.PadLeft(3, "0"c)) IsNot Nothing
                        counter = counter + 1
                    End While

                    ' Stored as a string exactly as given, so the caller supplies the
                    ' "field0|field1" form.
                    k.SetValue(nextKeyName & counter.ToString.PadLeft(3, "0"c), value, RegistryValueKind.String)
                    k.Close()

                    Return True
                End If
            Catch ex As Exception

            End Try

            Return False
        End Function

        Public Shared Function IsFavoriteLocation(registryKeyName As String, _
                                                  prefix As String, _
                                                  location As String) As Boolean


            Return False
        End Function

        ''' <summary>
        ''' Removes a single value byte from a registry sub-key.
        ''' </summary>
        ''' <param name="subKey"></param>
        ''' <param name="value"></param>
        ''' <remarks>This is not to be confused with DeleteSubKeyTree(subKeyName)</remarks>
        Public Shared Function Remove(subKey As String, _
                                      value As String) As Boolean
            Try
                ' A missing key yields Nothing, and the next call throws into the Catch, returning
                ' False.
                Dim k As RegistryKey = Registry.CurrentUser.OpenSubKey(subKey, True)

                ' Deletes only an existing value; True is returned whether or not the value was
                ' there.
                If k.GetValue(value) IsNot Nothing Then
                    k.DeleteValue(value, False)
                End If

                k.Close()

                Return True
            Catch ex As Exception

            End Try

            Return False
        End Function

        ''' <summary>
        ''' Enables/disables a given registry value.
        ''' </summary>
        ''' <param name="subKey"></param>
        ''' <param name="state"></param>
        Public Shared Function SetEnabledState(subKey As String, _
                                               value As String, _
                                               state As Boolean) As Boolean

            ' Opened before the Try. A missing key gives Nothing, GetValue then throws inside the
            ' Try, and False is returned.
            Dim k As RegistryKey = Registry.CurrentUser.OpenSubKey(subKey, True)

            Try
                Dim modifiedValue As String = Nothing
                ' A missing value reads as "", which returns False without writing.
                Dim locationString As String = CStr(k.GetValue(value, ""))

                If locationString.IsLogicallyEmpty Then
                    k.Close()
                    Return False
                Else
                    Dim split As String() = locationString.Split(FavoriteDelimiter, FavoriteFieldCount)

                    If split.Length < 2 Then
                        ' With fewer than two fields, Exit Try passes through Finally to return
                        ' False, and the value is left unchanged.
                        Exit Try
                    Else
                        ' "C:\Walls|Walls" with state False becomes "C:\Walls|Walls|disabled";
                        ' with True, any third field is dropped.
                        If state = False Then   'Disabled
                            modifiedValue = "|disabled"
                        End If
                        locationString = split(0) & "|" & split(1) & modifiedValue
                        k.SetValue(value, locationString, RegistryValueKind.String)
                    End If
                    k.Close()
                    Return True
                End If
            Catch ex As Exception
            Finally
                If k IsNot Nothing Then
                    k.Close()
                End If
            End Try

            Return False
        End Function

        ''' <summary>
        ''' Returns field1 of each matching value, ordered by field0 under the default string
        ''' comparer; entries with the same field0 are all kept. Pass disabled = True to include
        ''' disabled entries.
        ''' </summary>
        Public Shared Function GetFavoriteLocations(subKey As String, _
                                                    prefix As String, _
                                                    Optional disabled As Boolean = False) As String()
            Dim locationList As New List(Of String())
            Dim k As RegistryKey = Registry.CurrentUser.OpenSubKey(subKey, False)
            Dim nextKeyName As String = prefix & "_location"

            For Each valueName As String In k.GetValueNames
                If System.Text.RegularExpressions.Regex.IsMatch(valueName, "^" & nextKeyName & "\d\d\d$", System.Text.RegularExpressions.RegexOptions.IgnoreCase) Then
                    ' Here Split has no count, so "a|b|c|d" yields four parts, and the disabled
                    ' test, which needs exactly three, keeps such a value.
                    Dim split() As String = CStr(k.GetValue(valueName, Nothing)).Split(FavoriteDelimiter)

                    If split.Length >= 2 Then  '2 or 3
                        If Not disabled AndAlso split.Length = FavoriteFieldCount AndAlso split(2).ToLower = "disabled" Then
                            Continue For
                        End If
                        ' A missing key throws through k, which is not caught in this method.
                        locationList.Add(split)
                    End If
                End If
            Next
            k.Close()

            ' LINQ OrderBy is stable, so entries with equal field0 keep registry order; {"b","x"}
            ' and {"a","y"} return {"y","x"}.
            Return locationList.OrderBy(Function(location) location(0)).Select(Function(location) location(1)).ToArray
        End Function

    End Class

End Namespace
