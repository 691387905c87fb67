// Stand-in for the mobile web service's and the socket server's data: reads the small files in
// stubs/Server/data (symbols, lists, easy scans, accounts, chart templates) and holds the users,
// watchlists and orders made at run time in memory.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using Newtonsoft.Json.Linq;

namespace RALNELOR.Stubs.Server
{
    public class SymbolRow
    {
        public int ID;
        public string Symbol;
        public string Name;
        public double Last;
        public double PrevClose;
        public long Volume;
        public double Net => Math.Round(Last - PrevClose, 4);
        public double Perc => PrevClose == 0 ? 0 : Math.Round((Last - PrevClose) / PrevClose * 100, 2);
    }

    public class ListRow
    {
        public string ID;
        public string Name;
        public string Group;
        public List<string> Children = new List<string>();
        public List<int> Members = new List<int>();
    }

    public class ScanRow
    {
        public string ID;
        public string Name;
        public string Field;
        public string Op;
        public double Value;

        public bool Matches(SymbolRow s)
        {
            double v = Field == "vol" ? s.Volume : Field == "price" ? s.Last : s.Perc;
            return Op == "<" ? v < Value : v > Value;
        }
    }

    public class PositionRow
    {
        public int SymbolID;
        public decimal Quantity;
        public decimal Cost;
    }

    public class AccountRow
    {
        public int ID;
        public string Name;
        public bool Simulated;
        public decimal Cash;
        public List<PositionRow> Positions = new List<PositionRow>();
    }

    public class WatchListRow
    {
        public string ID;
        public string Name;
        public List<int> Members = new List<int>();
    }

    public class UserRow
    {
        public int Cid;
        public int Wid;
        public string Name;
        public string Email;
        public string Password;
        public bool OptIn;
        public string Token;
        public string Dt;
        public bool EasyScan;
        public bool Rt;
        public List<WatchListRow> WatchLists = new List<WatchListRow>();
        /// <summary>Orders by account id, as the socket's PlaceOrder stored them.</summary>
        public Dictionary<int, List<RALNELOR.Mobile.Massive.Order>> Orders = new Dictionary<int, List<RALNELOR.Mobile.Massive.Order>>();
    }

    public class ServerData
    {
        public readonly object Lock = new object();
        public readonly Dictionary<int, SymbolRow> Symbols = new Dictionary<int, SymbolRow>();
        public readonly Dictionary<string, ListRow> Lists = new Dictionary<string, ListRow>();
        public readonly List<ScanRow> Scans = new List<ScanRow>();
        public readonly List<AccountRow> Accounts = new List<AccountRow>();
        public readonly List<KeyValuePair<string, string>> Templates = new List<KeyValuePair<string, string>>();
        public readonly List<UserRow> Users = new List<UserRow>();
        int nextCid = 1001;
        long nextOrderID = 70001;

        public static string DefaultFolder()
        {
            return Path.Combine(AppContext.BaseDirectory, "ServerData");
        }

        public ServerData(string folder)
        {
            foreach (var line in File.ReadAllLines(Path.Combine(folder, "symbols.csv")))
            {
                if (line.StartsWith("#") || line.StartsWith("id,") || line.Trim().Length == 0) continue;
                var f = line.Split(',');
                var s = new SymbolRow
                {
                    ID = int.Parse(f[0]), Symbol = f[1], Name = f[2],
                    Last = double.Parse(f[3], CultureInfo.InvariantCulture),
                    PrevClose = double.Parse(f[4], CultureInfo.InvariantCulture),
                    Volume = long.Parse(f[5])
                };
                Symbols[s.ID] = s;
            }
            var lists = JObject.Parse(File.ReadAllText(Path.Combine(folder, "lists.json")));
            foreach (var l in lists["lists"])
            {
                var row = new ListRow { ID = (string)l["id"], Name = (string)l["name"], Group = (string)l["group"] ?? "" };
                if (l["children"] != null) row.Children = l["children"].Select(c => (string)c).ToList();
                if (l["members"] != null) row.Members = l["members"].Select(c => (int)c).ToList();
                Lists[row.ID] = row;
            }
            foreach (var s in lists["scans"])
                Scans.Add(new ScanRow { ID = (string)s["id"], Name = (string)s["name"], Field = (string)s["field"], Op = (string)s["op"], Value = (double)s["value"] });
            var accounts = JObject.Parse(File.ReadAllText(Path.Combine(folder, "accounts.json")));
            foreach (var a in accounts["accounts"])
            {
                var row = new AccountRow { ID = (int)a["id"], Name = (string)a["name"], Simulated = (bool)a["simulated"], Cash = (decimal)a["cash"] };
                foreach (var p in a["positions"])
                    row.Positions.Add(new PositionRow { SymbolID = (int)p["symbol"], Quantity = (decimal)p["qty"], Cost = (decimal)p["cost"] });
                Accounts.Add(row);
            }
            var templates = JObject.Parse(File.ReadAllText(Path.Combine(folder, "templates.json")));
            foreach (var t in templates["templates"])
                Templates.Add(new KeyValuePair<string, string>((string)t["n"], (string)t["i"]));
        }

        public UserRow UserByEmail(string email)
        {
            return Users.FirstOrDefault(u => string.Equals(u.Email, email, StringComparison.OrdinalIgnoreCase));
        }

        /// <summary>The user a token was issued to, or null for a token this server never issued.</summary>
        public UserRow UserByToken(string token)
        {
            if (string.IsNullOrEmpty(token)) return null;
            return Users.FirstOrDefault(u => u.Token == token);
        }

        public int NextCid()
        {
            return nextCid;
        }

        public UserRow AddUser(string name, string email, string password, bool optIn)
        {
            var u = new UserRow { Cid = nextCid++, Name = name, Email = email, Password = password, OptIn = optIn };
            u.Wid = u.Cid + 100000;
            u.WatchLists.Add(new WatchListRow { ID = Guid.NewGuid().ToString(), Name = "My Watchlist" });
            Users.Add(u);
            return u;
        }

        public long NextOrderID()
        {
            return nextOrderID++;
        }

        public AccountRow Account(int id)
        {
            return Accounts.FirstOrDefault(a => a.ID == id);
        }
    }
}
