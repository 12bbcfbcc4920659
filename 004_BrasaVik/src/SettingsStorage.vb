' Stores typed application settings as key/value rows in a SQLite file, each row holding the value
' as text plus a numeric type code. Every read, write and delete opens its own connection through
' Storage.GetConnection on the path given to the constructor, so no connection is kept between
' calls. Writers turn a value into invariant-culture text (dates as tick counts, booleans as
' resource strings) and then update or insert depending on whether the key already exists. Readers
' fetch the row once and convert the text back according to the stored type code.
Imports System.Data.SQLite
Imports System.Globalization

Public Class SettingsStorage

    ''' <summary>
    ''' Path of the settings database file, read by every operation to open a fresh connection.
    ''' </summary>
    Private ReadOnly _fullPath As String


    ''' <summary>
    ''' Built once from the resource template with the key and value column definitions;
    ''' Storage.InitializeSettingsFileSchema runs it against a newly created file.
    ''' </summary>
    Public Shared ReadOnly CreateTable As String =
        String.Format(CultureInfo.InvariantCulture,
            StorageResources.CreateSettingsTable, StorageResources.SettingsVrchar, StorageResources.Key,
            StorageResources.SettingsVrchar, StorageResources.SettingsValue)

    ''' <summary>
    ''' Nothing is opened or checked here, so any problem with the path only appears when a later
    ''' call opens a connection.
    ''' </summary>
    Public Sub New(ByVal filePath As String)
        Me._fullPath = filePath
    End Sub

    ''' <summary>
    ''' The existence test reads the whole row; DeleteValue and SetValue use it to choose between
    ''' deleting, doing nothing, updating and inserting.
    ''' </summary>
    Public Function IsKeyAvailable(ByVal key As String) As Boolean
        Dim settingItem = GetSettingsItem(key)

        Return settingItem IsNot Nothing
    End Function

    ''' <summary>
    ''' Doubles single quotes so the text can sit inside a quoted SQL literal, e.g. O'Brien becomes
    ''' O''Brien; a Nothing value becomes an empty string.
    ''' </summary>
    Private Shared Function EscapeSqlText(ByVal value As String) As String
        Return If(value, String.Empty).Replace("'", "''")
    End Function

    ''' <summary>
    ''' Returns Nothing when no row matches; if several rows matched, only the first one read is
    ''' used.
    ''' </summary>
    Private Function GetSettingsItem(ByVal key As String) As SettingsItem
        Dim itemToReturn As SettingsItem = Nothing

        ' Load from database
        Using connection As SQLiteConnection = Storage.GetConnection(Me._fullPath)
            Using command As New SQLiteCommand(connection)
                command.CommandText =
                    String.Format(CultureInfo.InvariantCulture,
                        StorageResources.GetRecord, StorageResources.Key, EscapeSqlText(key))

                Using reader As SQLiteDataReader = command.ExecuteReader()
                    If reader.Read() Then
                        itemToReturn = New SettingsItem()
                        ' The stored integer is cast to the enum without a range check, so an
                        ' unknown code still yields an item and is rejected later by Data.
                        itemToReturn.Type = CType(reader.GetInt32(reader.GetOrdinal(StorageResources.SettingsTypeInfo)),
                                                  SettingsValueType)
                        itemToReturn.Value = reader.GetString(reader.GetOrdinal(StorageResources.SettingsValue))
                    End If
                End Using
            End Using

            ' Returning inside the Using block still disposes the connection.
            Return itemToReturn
        End Using
    End Function

    ''' <summary>
    ''' Default property, so callers can write settings("Name") and get a boxed value whose runtime
    ''' type follows the stored type code.
    ''' </summary>
    Default Public Property Data(ByVal key As String) As Object
        Get
            Dim item As SettingsItem = GetSettingsItem(key)

            ' A missing key throws instead of returning Nothing, so callers that tolerate absence
            ' should test IsKeyAvailable first.
            If item Is Nothing Then
                Throw New ArgumentException(key & StorageResources.KeyNotFound)
            Else
                Select Case item.Type
                    Case SettingsValueType.StringValue
                        Return item.Value
                    Case SettingsValueType.BooleanValue
                        ' Any stored text other than TrueString reads as False.
                        Return item.Value = StorageResources.TrueString
                    Case SettingsValueType.DateValue
                        ' Dates are stored as tick counts, e.g. 630822816000000000 becomes
                        ' midnight on 1 January 2000, with DateTimeKind left unspecified.
                        Return New DateTime(Long.Parse(item.Value))
                    Case SettingsValueType.IntegerValue
                        Return Integer.Parse(item.Value)
                    Case SettingsValueType.DoubleValue
                        Return Double.Parse(item.Value, CultureInfo.InvariantCulture)
                    ' A row with an unrecognised type code gets the same not-found message as a
                    ' missing key.
                    Case Else
                        Throw New ArgumentException(key & StorageResources.KeyNotFound)
                End Select
            End If
        End Get
        Set(ByVal value As Object)
            ' Only these five runtime types are accepted; a Long, Single, Decimal or Nothing falls
            ' through to the TypeUnknown exception, so settings("Count") = 5L throws.
            If TypeOf value Is String Then
                SetValue(key, SettingsValueType.StringValue, CStr(value))
            ElseIf TypeOf value Is Boolean Then
                SetValue(key, SettingsValueType.BooleanValue,
                    If(CBool(value), StorageResources.TrueString, StorageResources.FalseString))
            ElseIf TypeOf value Is Date Then
                SetValue(key, SettingsValueType.DateValue, CDate(value).Ticks.ToString(CultureInfo.InvariantCulture))
            ElseIf TypeOf value Is Integer Then
                SetValue(key, SettingsValueType.IntegerValue, CInt(value).ToString(CultureInfo.InvariantCulture))
            ElseIf TypeOf value Is Double Then
                SetValue(key, SettingsValueType.DoubleValue, CDbl(value).ToString(CultureInfo.InvariantCulture))
            Else
                Throw New ArgumentException(key & StorageResources.TypeUnknown)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Each typed getter throws the same message for a missing key and for a wrong type; a value
    ''' written with SetValue(key, "5") makes GetIntegerValue throw even though the text parses.
    ''' </summary>
    Public Function GetStringValue(ByVal key As String) As String
        Dim item As SettingsItem = GetSettingsItem(key)

        If item Is Nothing Then
            Throw New ArgumentException(key & StorageResources.TypeMismatchIncorrectAPIUsed)
        Else
            If item.Type <> SettingsValueType.StringValue Then
                Throw New ArgumentException(key & StorageResources.TypeMismatchIncorrectAPIUsed)
            Else
                Return item.Value
            End If
        End If
    End Function

    Public Function GetIntegerValue(ByVal key As String) As Integer
        Dim item As SettingsItem = GetSettingsItem(key)

        If item Is Nothing Then
            Throw New ArgumentException(key & StorageResources.TypeMismatchIncorrectAPIUsed)
        Else
            If item.Type <> SettingsValueType.IntegerValue Then
                Throw New ArgumentException(key & StorageResources.TypeMismatchIncorrectAPIUsed)
            Else
                Return Integer.Parse(item.Value)
            End If
        End If
    End Function

    Public Function GetDateValue(ByVal key As String) As Date
        Dim item As SettingsItem = GetSettingsItem(key)

        If item Is Nothing Then
            Throw New ArgumentException(key & StorageResources.TypeMismatchIncorrectAPIUsed)
        Else
            If item.Type <> SettingsValueType.DateValue Then
                Throw New ArgumentException(key & StorageResources.TypeMismatchIncorrectAPIUsed)
            Else
                ' Rebuilds the date from the tick string written by the Date setter, so the round
                ' trip keeps full tick precision.
                Return New DateTime(Long.Parse(item.Value))
            End If
        End If
    End Function

    Public Function GetBooleanValue(ByVal key As String) As Boolean
        Dim item As SettingsItem = GetSettingsItem(key)

        If item Is Nothing Then
            Throw New ArgumentException(key & StorageResources.TypeMismatchIncorrectAPIUsed)
        Else
            If item.Type <> SettingsValueType.BooleanValue Then
                Throw New ArgumentException(key & StorageResources.TypeMismatchIncorrectAPIUsed)
            Else
                ' Matches the writer's TrueString; any other text gives False.
                Return item.Value = StorageResources.TrueString
            End If
        End If
    End Function

    Public Function GetDoubleValue(ByVal key As String) As Double
        Dim item As SettingsItem = GetSettingsItem(key)

        If item Is Nothing Then
            Throw New ArgumentException(key & StorageResources.TypeMismatchIncorrectAPIUsed)
        Else
            If item.Type <> SettingsValueType.DoubleValue Then
                Throw New ArgumentException(key & StorageResources.TypeMismatchIncorrectAPIUsed)
            Else
                ' Invariant culture pairs with the writer, so "1.5" reads back as 1.5 whatever the
                ' current culture.
                Return Double.Parse(item.Value, CultureInfo.InvariantCulture)
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns False for a missing key without running the delete, and True only when exactly one
    ''' row was removed.
    ''' </summary>
    Public Function DeleteValue(ByVal [key] As String) As Boolean
        Using connection As SQLiteConnection = Storage.GetConnection(Me._fullPath)
            Using command As New SQLiteCommand(connection)
                ' IsKeyAvailable opens a second connection while this one is still open.
                If Me.IsKeyAvailable([key]) Then
                    command.CommandText =
                        String.Format(CultureInfo.InvariantCulture,
                            StorageResources.DeleteRecord, StorageResources.Key, StorageResources.String, EscapeSqlText([key]))

                    Return command.ExecuteNonQuery() = 1
                Else
                    Return False
                End If
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Returns True only when exactly one row was affected; the public overloads discard this
    ''' result.
    ''' </summary>
    Private Function SetValue(ByVal key As String, ByVal type As SettingsValueType, ByVal data As String) As Boolean
        Using connection As SQLiteConnection = Storage.GetConnection(Me._fullPath)
            Using command As New SQLiteCommand(connection)
                ' The existence check runs on its own connection before the write on this one.
                If IsKeyAvailable(key) Then
                    ' key is present in the database. Hence update the data
                    command.CommandText =
                        String.Format(CultureInfo.InvariantCulture,
                            StorageResources.UpdateRecord, StorageResources.TableNameSettings,
                            StorageResources.SettingsValue, StorageResources.SettingsTypeInfo, StorageResources.Key)

                    ' The update binds key, type and value as named parameters whose names are the
                    ' same column resources used in the template.
                    Storage.SetStringTypeCommandParameters(command, StorageResources.Key, key)
                    Storage.SetIntTypeCommandParameters(command, StorageResources.SettingsTypeInfo, type)
                    Storage.SetStringTypeCommandParameters(command, StorageResources.SettingsValue, data)
                Else
                    ' key is not present in the db. Hence insert data
                    command.CommandText =
                        String.Format(CultureInfo.InvariantCulture,
                            StorageResources.InsertRecord, StorageResources.TableNameSettings,
                            StorageResources.SettingsKey, StorageResources.SettingsTypeInfo, StorageResources.SettingsValue,
                            EscapeSqlText(key), CInt(type), EscapeSqlText(data))
                End If

                ' In the insert branch the key, type code and value are written straight into the
                ' SQL text, escaped by EscapeSqlText, instead of being bound as parameters.
                Return command.ExecuteNonQuery() = 1
            End Using
        End Using
    End Function

    ''' <summary>
    ''' These overloads pick the type code from the compile-time type and use the same encodings as
    ''' the Data setter, so a value written either way reads back through either the typed getters
    ''' or Data.
    ''' </summary>
    Public Sub SetValue(ByVal key As String, ByVal value As String)
        SetValue(key, SettingsValueType.StringValue, value)
    End Sub

    Public Sub SetValue(ByVal key As String, ByVal value As Integer)
        SetValue(key, SettingsValueType.IntegerValue, value.ToString(CultureInfo.InvariantCulture))
    End Sub

    Public Sub SetValue(ByVal key As String, ByVal value As Date)
        ' Stores the tick count, e.g. midnight on 1 January 2000 becomes "630822816000000000".
        SetValue(key, SettingsValueType.DateValue, value.Ticks.ToString(CultureInfo.InvariantCulture))
    End Sub

    Public Sub SetValue(ByVal key As String, ByVal value As Boolean)
        ' Stores the resource strings that GetBooleanValue compares against.
        SetValue(key, SettingsValueType.BooleanValue,
            If(value, StorageResources.TrueString, StorageResources.FalseString))
    End Sub

    Public Sub SetValue(ByVal key As String, ByVal value As Double)
        ' Invariant formatting keeps the decimal separator as a dot, e.g. 2.5 is stored as "2.5".
        SetValue(key, SettingsValueType.DoubleValue, value.ToString(CultureInfo.InvariantCulture))
    End Sub
End Class
