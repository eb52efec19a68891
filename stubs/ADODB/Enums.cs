// Stand-in for Microsoft ADO (COM, ADODB): the enums the parts use, with ADO's numeric values.
namespace ADODB
{
    #region CommandTypeEnum
    public enum CommandTypeEnum
    {
        adCmdUnspecified = -1,
        adCmdText = 1,
        adCmdStoredProc = 4,
        adCmdUnknown = 8
    }
    #endregion

    #region ExecuteOptionEnum
    public enum ExecuteOptionEnum
    {
        adOptionUnspecified = -1,
        adExecuteNoRecords = 128
    }
    #endregion

    #region DataTypeEnum
    public enum DataTypeEnum
    {
        adInteger = 3,
        adDate = 7,
        adBSTR = 8,
        adBoolean = 11,
        adChar = 129,
        adWChar = 130,
        adNumeric = 131,
        adDBDate = 133,
        adDBTimeStamp = 135,
        adVarChar = 200,
        adLongVarChar = 201,
        adVarWChar = 202,
        adLongVarBinary = 205
    }
    #endregion

    #region ParameterDirectionEnum
    public enum ParameterDirectionEnum
    {
        adParamInput = 1,
        adParamOutput = 2
    }
    #endregion

    #region ObjectStateEnum
    public enum ObjectStateEnum
    {
        adStateClosed = 0,
        adStateOpen = 1
    }
    #endregion

    #region Connection enums
    public enum ConnectOptionEnum
    {
        adConnectUnspecified = -1
    }

    public enum CursorLocationEnum
    {
        adUseServer = 2,
        adUseClient = 3
    }

    public enum IsolationLevelEnum
    {
        adXactCursorStability = 4096,
        adXactReadUncommitted = 256
    }

    // Imported by ImplIMP.CtrlIVts.vb; no member is named.
    public enum ConnectModeEnum
    {
    }
    #endregion

    #region Recordset enums
    public enum CursorTypeEnum
    {
        adOpenStatic = 3
    }

    // Imported by ImplIMP.CtrlIVts.vb; no member is named.
    public enum LockTypeEnum
    {
    }

    public enum FieldAttributeEnum
    {
        adFldUnspecified = -1
    }
    #endregion

    #region Stream enums
    public enum LineSeparatorEnum
    {
        adCRLF = -1
    }
    #endregion
}
