/*
 * Codes the database engine, from Unknown at zero, which is the default, through Access to the SQL
 * Server releases.
 */
namespace LANTAVIA.Enums
{
    public enum ESQLVersion //enumNumDatabaseVersion
    {
        Unknown = 0,
        MS_Access = 1,
        SQLServer_6_5 = 2,
        SQLServer_7 = 3,
        SQLServer_2000 = 4,
        SQLServer_2005 = 5,
        SQLServer_2008 = 6,
        SQLServer_2008_R2 = 7,
        SQLServer_2012 = 8,
        SQLServer_2014 = 9,
        SQLServer_2017 = 10,
        /// <summary>
        /// SQLServer_2019 is the highest value at 11; SQL2000 and SQL2005 alias 4 and 5.
        /// </summary>
        SQLServer_2019 = 11,
        // Names the callers use for the members above.
        SQL2000 = SQLServer_2000, SQL2005 = SQLServer_2005
    }
}
