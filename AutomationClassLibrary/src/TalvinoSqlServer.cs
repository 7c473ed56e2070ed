/*
 * Builds per-application connection settings. The server host is the framework's SupportURL with
 * any http or https prefix removed, and the catalog is the application name. A blank application
 * name gives empty strings for both the connection string and the engine.
 */
using System;
using alphaFrameWork;
using bhtaFramework;


namespace AutomationClassLibrary.BusinessObjects {
    class TalvinoSqlServer {
        public string GetConnectionString(string Application) {
            string ConnStr = "server=" + new bhtaFramework.bhtaFramework().SupportURL.Replace("http://", "").Replace("https://", "") + ";Initial Catalog=@Application;uid=l1usr;pwd=<db-password>;";
            if (Application.Trim().Length > 0)
                return ConnStr.Replace("@Application", Application);
            else
                return "";
        }
        public string GetDatabaseEngine(string Application) {
            if (Application.Trim().Length > 0)
                return "SQLCLIENT";
            else
                return "";
        }

    }
}
