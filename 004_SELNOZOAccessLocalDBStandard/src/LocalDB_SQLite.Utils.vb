Imports System.Runtime.CompilerServices
Imports System.Data.Common

Imports Microsoft.Data.Sqlite

Imports lantavel.selnozo.access.TransObjects
Imports lantavel.selnozo.access.TransObjects.TransDef

Partial Public Class LocalDB_SQLite
    Inherits LocalDB_Base


End Class
