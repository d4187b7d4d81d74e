-- Registers the .NET stored procedure ClrReader in AdventureWorks. Run with sqlcmd, giving the
-- built library's path as it is seen from the server:
--   sqlcmd -S <server> -U <user> -i ClrReader.sql -v ClrReaderDll="C:\...\ClrReader.dll"
USE AdventureWorks
GO
EXEC sp_configure 'clr enabled', 1
RECONFIGURE
GO
CREATE ASSEMBLY ClrReader FROM '$(ClrReaderDll)' WITH PERMISSION_SET = SAFE
GO
CREATE PROCEDURE ClrReader @count int
AS EXTERNAL NAME ClrReader.[Alrelio.Sample.WinDev0612.StoredProcedures].ClrReader
GO
