// Stand-in for Microsoft's ADODB COM library: the interfaces and enums that the product and the
// three interop interfaces of 010_ADODB name, with ADO's values.
namespace ADODB
{
    public interface _ADO { }
    public interface Recordset21 : _ADO { }

    public enum ObjectStateEnum { adStateClosed = 0, adStateOpen = 1 }
    public enum CursorTypeEnum { adOpenUnspecified = -1, adOpenForwardOnly = 0, adOpenKeyset = 1, adOpenDynamic = 2, adOpenStatic = 3 }
    public enum LockTypeEnum { adLockUnspecified = -1, adLockReadOnly = 1, adLockPessimistic = 2, adLockOptimistic = 3, adLockBatchOptimistic = 4 }
    public enum ConnectOptionEnum { adConnectUnspecified = -1, adAsyncConnect = 16 }
    public enum CommandTypeEnum { adCmdUnspecified = -1, adCmdText = 1, adCmdTable = 2, adCmdStoredProc = 4, adCmdUnknown = 8 }
    public enum DataTypeEnum { adEmpty = 0, adInteger = 3, adVarChar = 200, adVarWChar = 202 }
    public enum ParameterDirectionEnum { adParamUnknown = 0, adParamInput = 1, adParamOutput = 2, adParamInputOutput = 3, adParamReturnValue = 4 }
    public enum MoveRecordOptionsEnum { adMoveUnspecified = -1 }
    public enum CopyRecordOptionsEnum { adCopyUnspecified = -1 }
    public enum ConnectModeEnum { adModeUnknown = 0 }
    public enum RecordCreateOptionsEnum { adFailIfNotExists = -1 }
    public enum RecordOpenOptionsEnum { adOpenRecordUnspecified = -1 }
    public enum AffectEnum { adAffectCurrent = 1, adAffectGroup = 2, adAffectAll = 3 }
    public enum CursorOptionEnum { adHoldRecords = 256 }
    public enum SearchDirectionEnum { adSearchBackward = -1, adSearchForward = 1 }
    public enum PersistFormatEnum { adPersistADTG = 0, adPersistXML = 1 }
    public enum StringFormatEnum { adClipString = 2 }
    public enum CompareEnum { adCompareLessThan = 0, adCompareEqual = 1, adCompareGreaterThan = 2 }
    public enum ResyncEnum { adResyncUnderlyingValues = 1, adResyncAllValues = 2 }
    public enum SeekEnum { adSeekFirstEQ = 1 }
    public enum StreamOpenOptionsEnum { adOpenStreamUnspecified = -1 }
    public enum SaveOptionsEnum { adSaveCreateNotExist = 1, adSaveCreateOverWrite = 2 }
    public enum StreamWriteEnum { adWriteChar = 0, adWriteLine = 1 }
}
