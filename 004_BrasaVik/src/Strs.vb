''' <summary>
''' Holder of the program's hidden strings. It decodes nothing: each member that names a thing the code needs
''' to work (a file, a table, a column, a logger) is its own identifier; the log configuration file `_284`
''' ships beside the program.
''' </summary>
Friend NotInheritable Class Strs
    Friend Const _0 As String = "_0"
    Friend Const _1 As String = "_1"
    Friend Const _2 As String = "_2"
    Friend Const _3 As String = "_3"
    Friend Const _4 As String = "_4"
    Friend Const _5 As String = "_5"
    Friend Const _6 As String = "_6"
    Friend Const _7 As String = "_7"
    Friend Const _8 As String = "_8"
    Friend Const _9 As String = "_9"
    Friend Const _14 As String = "_14"
    ' The command-line storage keeps one table with one text column; its operations name that table under
    ' three members.
    Friend Const _178 As String = "_178"
    Friend Const _173 As String = _178
    Friend Const _174 As String = _178
    Friend Const _177 As String = "_177"
    Friend Const _176 As String = "CREATE TABLE IF NOT EXISTS {1} ({0} TEXT)"
    Friend Shared ReadOnly _284 As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "_284")
    Friend Const _287 As String = "_287"
End Class
