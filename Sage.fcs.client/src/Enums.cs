namespace Sage.fcs.client
{
    /// <summary>
    /// How DoLogin signs the user in. AUTO: with the workgroup, user and password of the request
    /// on the SCAS Auth service.
    /// </summary>
    public enum LoginMode
    {
        LOGIN_MODE_AUTO = 0
    }

    /// <summary>
    /// Language of the dialogs, by its Windows language id.
    /// </summary>
    public enum LanguageID
    {
        LANGUAGE_ID_ENGLISH = 1033
    }

    /// <summary>
    /// Owner of the database connection string asked by ConnectionString: the SCPS Security
    /// service knows them as DBO, DBA and USR.
    /// </summary>
    public enum DatabaseOwner
    {
        DATABASE_OWNER_DBO = 0,

        DATABASE_OWNER_DBA = 1,

        DATABASE_OWNER_USERS = 2
    }
}
