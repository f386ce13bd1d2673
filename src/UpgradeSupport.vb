' Creates one shared DAO database engine, built on first use, which any code in this assembly can
' reach through the Friend field.
Option Strict Off
Option Explicit On

Module UpgradeSupport
      Friend DAODBEngine_definst As Microsoft.Office.Interop.Access.Dao.DBEngine = New Microsoft.Office.Interop.Access.Dao.DBEngineClass()
End Module
