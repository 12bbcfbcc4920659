''' <summary>
''' Names and SQL templates of the storages (the settings table).
''' </summary>
Friend NotInheritable Class StorageResources
    Friend Const DatasourceKey As String = "Data Source="
    Friend Const VersionKey As String = ";Version=3;"
    Friend Const Desk As String = ""

    Friend Const TrueString As String = "True"
    Friend Const FalseString As String = "False"
    Friend Const KeyNotFound As String = ": key not found"
    Friend Const TypeUnknown As String = ": type unknown"
    Friend Const TypeMismatchIncorrectAPIUsed As String = ": type mismatch, incorrect API used"

    Friend Const [String] As String = "TEXT"

    ' Settings: one key/type/value table
    Friend Const TableNameSettings As String = "Settings"
    Friend Const Key As String = "SettingsKey"
    Friend Const SettingsKey As String = Key
    Friend Const SettingsTypeInfo As String = "SettingsTypeInfo"
    Friend Const SettingsValue As String = "SettingsValue"
    Friend Const SettingsVrchar As String = "VARCHAR"
    ' {0} key type, {1} key column, {2} value type, {3} value column
    Friend Const CreateSettingsTable As String = "CREATE TABLE IF NOT EXISTS " & TableNameSettings &
        "({1} {0} PRIMARY KEY, " & SettingsTypeInfo & " INTEGER, {3} {2})"
    ' {0} key column, {1} key
    Friend Const GetRecord As String = "SELECT * FROM " & TableNameSettings & " WHERE {0}='{1}'"
    ' {0} table, {1} value column, {2} type column, {3} key column
    Friend Const UpdateRecord As String = "UPDATE {0} SET {1}=@{1},{2}=@{2} WHERE {3}=@{3}"
    ' {0} table, {1}-{3} key, type and value columns, {4}-{6} their values
    Friend Const InsertRecord As String = "INSERT INTO {0}({1},{2},{3}) VALUES('{4}',{5},'{6}')"
    ' {0} key column, {1} its type, {2} key
    Friend Const DeleteRecord As String = "DELETE FROM " & TableNameSettings & " WHERE {0}='{2}'"

End Class
