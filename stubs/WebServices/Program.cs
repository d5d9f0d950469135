// Stand-in for the web services the API readers call (the BLS CSV files, the BEA API and its
// workbooks, the NSI link and API), which this machine can't reach. It listens on a loopback port
// and answers each request from the files of a data folder, computed per request:
//   bls/<year>/<quarter>/<aggregation>/<code>.csv   served as stored, under /bls/
//   bea/<ParameterName>.csv                         GetParameterValues: one ParamValue per row
//   bea/<datasetname>.csv                           GetData: the rows whose columns equal the
//                                                   request's parameters of the same names
//   bea/xls/<file>                                  the workbooks, under /industry/xls/
//   nsi/structures.csv                              the NSI API under /nsi/ (statistics,
//                                                   structures, export); /fwlink/ answers the
//                                                   address of that root
// Tables are CSV files: a row of column names, a row of types ("string" or "numeric"), then data.
// Start: WebServices.exe <port> <data folder>
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Xml.Linq;

namespace WebServices
{
    public static class Program
    {
        static string data;

        public static int Main(string[] args)
        {
            if (args.Length != 2)
            {
                Console.Error.WriteLine("usage: WebServices.exe <port> <data folder>");
                return 2;
            }
            data = Path.GetFullPath(args[1]);
            var listener = new HttpListener();
            listener.Prefixes.Add("http://127.0.0.1:" + int.Parse(args[0]) + "/");
            listener.Start();
            Console.WriteLine("listening on http://127.0.0.1:" + args[0] + "/");
            while (listener.IsListening)
            {
                HttpListenerContext context = listener.GetContext();
                try { Answer(context); }
                catch (Exception e) { Send(context.Response, 500, "text/plain", e.Message); }
            }
            return 0;
        }

        static void Answer(HttpListenerContext context)
        {
            string path = context.Request.Url.AbsolutePath;
            var query = context.Request.QueryString;
            if (path.StartsWith("/bls/"))
                SendFile(context.Response, Path.Combine(data, "bls", Local(path.Substring(5))), "text/csv");
            else if (path.StartsWith("/industry/xls/"))
                SendFile(context.Response, Path.Combine(data, "bea", "xls", Local(path.Substring(14))), "application/octet-stream");
            else if (path == "/api/data")
                Send(context.Response, 200, "text/xml", Bea(query));
            else if (path.StartsWith("/fwlink"))
                Send(context.Response, 200, "text/plain", "http://" + context.Request.Url.Authority + "/nsi/");
            else if (path.StartsWith("/nsi/"))
                Nsi(context.Response, path.Substring(5), query);
            else
                Send(context.Response, 404, "text/plain", "not found");
        }

        static string Local(string urlPath) => Uri.UnescapeDataString(urlPath).Replace('/', Path.DirectorySeparatorChar).Replace("..", "");

        static void SendFile(HttpListenerResponse response, string file, string type)
        {
            if (File.Exists(file)) Send(response, 200, type, File.ReadAllBytes(file));
            else Send(response, 404, "text/plain", "not found");
        }

        static void Send(HttpListenerResponse response, int status, string type, string body) => Send(response, status, type, Encoding.UTF8.GetBytes(body));

        static void Send(HttpListenerResponse response, int status, string type, byte[] body)
        {
            response.StatusCode = status;
            response.ContentType = type;
            response.ContentLength64 = body.Length;
            response.OutputStream.Write(body, 0, body.Length);
            response.Close();
        }

        /// <summary>A data table: names, types, rows.</summary>
        class Table
        {
            public string[] Names, Types;
            public List<string[]> Rows = new List<string[]>();

            public static Table Read(string file)
            {
                string[] lines = File.ReadAllLines(file).Where(l => l.Trim() != "").ToArray();
                var t = new Table { Names = lines[0].Split(','), Types = lines[1].Split(',') };
                foreach (string l in lines.Skip(2)) t.Rows.Add(l.Split(','));
                return t;
            }

            public int Column(string name) => Array.FindIndex(Names, n => string.Equals(n, name, StringComparison.OrdinalIgnoreCase));
            public bool Numeric(int c) => Types[c].Trim() == "numeric";
        }

        static string Bea(System.Collections.Specialized.NameValueCollection query)
        {
            string method = query["method"] ?? "";
            var results = new XElement("Results");
            if (method.Equals("GetParameterValues", StringComparison.OrdinalIgnoreCase))
            {
                Table t = Table.Read(Path.Combine(data, "bea", Local(query["ParameterName"]) + ".csv"));
                foreach (string[] row in t.Rows)
                    results.Add(new XElement("ParamValue", t.Names.Select((n, i) => new XAttribute(n, row[i]))));
            }
            else if (method.Equals("GetData", StringComparison.OrdinalIgnoreCase))
            {
                Table t = Table.Read(Path.Combine(data, "bea", Local(query["datasetname"]) + ".csv"));
                foreach (var (name, type) in t.Names.Zip(t.Types, (n, ty) => (n, ty)))
                    results.Add(new XElement("Dimensions", new XAttribute("Name", name), new XAttribute("DataType", type)));
                // Query keys that name no column, such as method or UserID, are dropped here, so
                // no key is checked, unlike the BEA API, which refuses a request without a valid
                // UserID. A kept value must equal the cell's text, ignoring case. ALL or a
                // comma-separated list, which the BEA API accepts for parameters such as Year,
                // here matches only a cell that holds that exact text.
                var filters = query.AllKeys.Select(k => (column: t.Column(k), value: query[k])).Where(f => f.column >= 0).ToList();
                foreach (string[] row in t.Rows.Where(r => filters.All(f => string.Equals(r[f.column], f.value, StringComparison.OrdinalIgnoreCase))))
                    results.Add(new XElement("Data", t.Names.Select((n, i) => new XAttribute(n, row[i]))));
            }
            else
                results.Add(new XElement("Error", new XAttribute("APIErrorDescription", "Unknown method " + method)));
            return new XDocument(new XElement("BEAAPI", results)).ToString();
        }

        static void Nsi(HttpListenerResponse response, string endpoint, System.Collections.Specialized.NameValueCollection query)
        {
            Table t = Table.Read(Path.Combine(data, "nsi", "structures.csv"));
            List<string[]> rows = Select(t, query["fips"], query["bbox"]);
            switch (endpoint)
            {
                case "statistics":
                    Send(response, 200, "application/json", Statistics(t, rows));
                    break;
                case "structures":
                    // Each feature holds only its properties, with no geometry member, unlike the
                    // NSI API, whose structures endpoint answers with GeoJSON features that carry
                    // point geometries.
                    var features = rows.Select(r => "{\"Feature\":\"Feature\",\"properties\":" + JsonObject(t, r) + "}");
                    Send(response, 200, "application/json", "{\"success\":\"true\",\"features\":[" + string.Join(",", features) + "]}");
                    break;
                case "export":
                    Send(response, 200, "text/csv", string.Join(",", t.Names) + "\r\n" + string.Concat(rows.Select(r => string.Join(",", r) + "\r\n")));
                    break;
                default:
                    Send(response, 404, "text/plain", "not found");
                    break;
            }
        }

        /// <summary>
        /// The structures whose census block id starts with the FIPS code, or that lie in the
        /// bounding box of two corners, or inside the closed polygon of three or more points.
        /// </summary>
        static List<string[]> Select(Table t, string fips, string bbox)
        {
            int cb = t.Column("cb_id"), x = t.Column("x"), y = t.Column("y");
            if (fips != null) return t.Rows.Where(r => r[cb].StartsWith(fips)).ToList();
            if (bbox == null) return new List<string[]>();
            double[] v = bbox.Split(',').Select(s => double.Parse(s, CultureInfo.InvariantCulture)).ToArray();
            var points = Enumerable.Range(0, v.Length / 2).Select(i => (x: v[2 * i], y: v[2 * i + 1])).ToArray();
            Func<string[], (double x, double y)> at = r => (double.Parse(r[x], CultureInfo.InvariantCulture), double.Parse(r[y], CultureInfo.InvariantCulture));
            if (points.Length == 2)
                return t.Rows.Where(r =>
                {
                    var p = at(r);
                    return p.x >= Math.Min(points[0].x, points[1].x) && p.x <= Math.Max(points[0].x, points[1].x)
                        && p.y >= Math.Min(points[0].y, points[1].y) && p.y <= Math.Max(points[0].y, points[1].y);
                }).ToList();
            return t.Rows.Where(r => Inside(at(r), points)).ToList();
        }

        /// <summary>Even-odd ray casting.</summary>
        static bool Inside((double x, double y) p, (double x, double y)[] ring)
        {
            bool inside = false;
            for (int i = 0, j = ring.Length - 1; i < ring.Length; j = i++)
                if ((ring[i].y > p.y) != (ring[j].y > p.y) &&
                    p.x < (ring[j].x - ring[i].x) * (p.y - ring[i].y) / (ring[j].y - ring[i].y) + ring[i].x)
                    inside = !inside;
            return inside;
        }

        /// <summary>Per damage function, the sums NSI_ST_DMGFUN holds; success is false when nothing was selected.</summary>
        static string Statistics(Table t, List<string[]> rows)
        {
            int fun = t.Column("st_dmgfun"), cat = t.Column("st_damcat");
            Func<string[], string, double> num = (r, name) => double.Parse(r[t.Column(name)], CultureInfo.InvariantCulture);
            var items = rows.GroupBy(r => r[fun]).Select(g =>
                "{\"ST_DMGFUN\":" + Quote(g.Key) + ",\"ST_DAMCAT\":" + Quote(g.First()[cat]) +
                ",\"SUM_VAL_STRUCT\":" + Number(g.Sum(r => num(r, "val_struct"))) +
                ",\"SUM_VAL_CONT\":" + Number(g.Sum(r => num(r, "val_cont"))) +
                ",\"SUM_POP_2AM_U65\":" + Number(g.Sum(r => num(r, "pop_2am_u65"))) +
                ",\"SUM_POP_2PM_U65\":" + Number(g.Sum(r => num(r, "pop_2pm_u65"))) +
                ",\"SUM_POP_2AM_O65\":" + Number(g.Sum(r => num(r, "pop_2am_o65"))) +
                ",\"SUM_POP_2PM_O65\":" + Number(g.Sum(r => num(r, "pop_2pm_o65"))) + "}");
            return "{\"success\":\"" + (rows.Count > 0 ? "true" : "false") + "\",\"items\":[" + string.Join(",", items) + "]}";
        }

        static string JsonObject(Table t, string[] row) =>
            "{" + string.Join(",", t.Names.Select((n, i) => Quote(n) + ":" + (t.Numeric(i) ? row[i] : Quote(row[i])))) + "}";

        static string Quote(string s) => "\"" + s.Replace("\\", "\\\\").Replace("\"", "\\\"") + "\"";

        static string Number(double d) => d.ToString("R", CultureInfo.InvariantCulture);
    }
}
