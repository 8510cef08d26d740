/*
 * Gathers the settings used to reach an archive database: its name, a linked server name, IP
 * address, port, user name and password, plus last run and update stamps. Every string defaults to
 * empty and the port defaults to zero.
 */
namespace LANTAVIA.Entities;

public class cls_ArchiveSetup
{
    public long ID { get; set; }

    public string ArchiveDatabaseName { get; set; } = "";

    public string LinkedServerName { get; set; } = "";

    public string IPAddress { get; set; } = "";

    public int PortNo { get; set; }

    public string UserName { get; set; } = "";

    public string Password { get; set; } = "";

    public DateTime LastRunDate { get; set; }

    public DateTime LastUpdated { get; set; }

    public long LastUserID { get; set; }


    /* Read-only fields */

    public bool _PasswordChanged { get; set; }
}
