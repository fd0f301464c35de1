// The indexer: tabuladx.exe /id=N /op=index|clear, run from the site's bin folder.
// Indexes (or clears) collection N by its collections/N/config_N.xml and records how it went there.
using System;
using System.IO;
using System.Linq;
using System.Xml;
using System.Xml.Linq;
using Lucene.Net.Analysis.Standard;
using Lucene.Net.Documents;
using Lucene.Net.Index;
using UglyToad.PdfPig;
using UglyToad.PdfPig.Content;

namespace tabuladx
{
    class Program
    {
        /// <summary>
        /// The collection's settings are loaded once in Main. Get and Set read and write the
        /// children of /collection. Main saves the file twice, once to mark the work as in progress
        /// and once with the result.
        /// </summary>
        static XmlDocument config = new XmlDocument();
        /// <summary>
        /// The log is opened in Main before any indexing and closed after the summary line, so Log
        /// only works between those two points.
        /// </summary>
        static StreamWriter log;

        static int Main(string[] args)
        {
            // A missing /id= or /op= argument leaves that value empty.
            string id = "", op = "";
            foreach (string a in args)
            {
                if (a.StartsWith("/id=")) id = a.Substring(4);
                if (a.StartsWith("/op=")) op = a.Substring(4);
            }
            // BaseDirectory ends with a separator, so it is trimmed first and GetDirectoryName
            // then gives the parent of bin. For example, "/srv/site/bin/" becomes "/srv/site".
            string site = Path.GetDirectoryName(AppDomain.CurrentDomain.BaseDirectory.TrimEnd('/', '\\'));
            string collectionFolder = Path.Combine(site, "collections", id);
            string configFile = Path.Combine(collectionFolder, "config_" + id + ".xml");
            config.Load(configFile);

            // An empty indexlogfile falls back to a new file under the collection's indexlog
            // folder, named op_yyyyMMdd_HHmmss.log.
            string logFile = P(Get("indexlogfile"));
            if (logFile == "")
                logFile = Path.Combine(collectionFolder, "indexlog", op + "_" + DateTime.Now.ToString("yyyyMMdd_HHmmss") + ".log");
            log = new StreamWriter(logFile);
            Set("lastlogfile", logFile);
            Set("collectionstatus", op == "clear" ? "Clearing" : "Indexing");
            // Saving before the work starts lets the site show Indexing or Clearing, and the log
            // path, while this process runs.
            config.Save(configFile);

            int count = 0;
            string status;
            try
            {
                // The third argument true creates a new, empty index over any existing one.
                // Clearing is therefore just opening and closing the writer, and indexing always
                // rebuilds from scratch.
                var writer = new IndexWriter(P(Get("indexfolder")), new StandardAnalyzer(), true);
                if (op == "index") count = Index(writer);
                writer.Close();
                // This line is reached only if opening, indexing and closing all succeed. Errors
                // on single files are caught inside Index and do not get here.
                status = op == "clear" ? "Cleared" : "Indexed";
            }
            catch (Exception ex)
            {
                Log("Error: " + ex.Message);
                // If Index throws, count keeps its initial 0, so an Error run records 0 documents.
                status = "Error";
            }
            Log(status + ": " + count + " documents");
            log.Close();

            Set("collectionstatus", status);
            Set("numdocuments", count.ToString());
            Set("lastupdated", DateTime.Now.ToString("dd-MMM-yyyy HH:mm:ss"));
            config.Save(configFile);
            // The exit code is 1 only when the status is Error.
            return status == "Error" ? 1 : 0;
        }

        /// <summary>
        /// Gathers the matching files and adds one Lucene document per file that reads without
        /// error. It returns how many documents were added.
        /// </summary>
        static int Index(IndexWriter writer)
        {
            int batch;
            // The batch size is applied only when it parses and is greater than 1. Otherwise the
            // writer keeps its default.
            if (int.TryParse(Get("indexbatchsize"), out batch) && batch > 1) writer.SetMaxBufferedDocs(batch);
            bool detail = Get("indexlogging") == "true";
            // Each non-empty folder in folderpaths is searched recursively for each ';'-separated
            // pattern, and Distinct drops files found twice. For example, "*.pdf;*.txt" over
            // a.pdf, sub/b.pdf, c.txt and d.doc yields three files.
            var files = Get("folderpaths").Split(';').Where(f => f != "")
                .SelectMany(f => Get("filepattern").Split(';').SelectMany(p => Directory.GetFiles(P(f), p, SearchOption.AllDirectories)))
                .Distinct();
            int count = 0;
            foreach (string file in files)
            {
                // A failure in one file is logged and skipped. That file does not raise count, and
                // the loop goes on to the next file.
                try
                {
                    var doc = new Document();
                    // The path is stored untokenized, so the whole path stays a single term.
                    doc.Add(new Field("path", file, Field.Index.UN_TOKENIZED));
                    string thumbnail = "", title = "";
                    if (file.EndsWith(".pdf", StringComparison.OrdinalIgnoreCase))
                    {
                        using (var pdf = PdfDocument.Open(file))
                        {
                            var pages = pdf.GetPages().ToList();
                            // The text of all pages is joined with newlines into one tokenized
                            // contents field.
                            doc.Add(new Field("contents", search.stripSpecialXMLCharacters(string.Join("\n", pages.Select(p => p.Text))), Field.Index.TOKENIZED));
                            doc.Add(new Field("pages", pages.Count.ToString(), Field.Index.UN_TOKENIZED));
                            if (Get("indexdocinfo") == "true")
                            {
                                var info = pdf.Information;
                                // The title is taken only when indexdocinfo is true. Otherwise the
                                // title field stays empty.
                                title = info.Title ?? "";
                                Add(doc, "author", info.Author);
                                Add(doc, "subject", info.Subject);
                                Add(doc, "keywords", info.Keywords);
                                Add(doc, "creator", info.Creator);
                                Add(doc, "producer", info.Producer);
                            }
                            UglyToad.PdfPig.Outline.Bookmarks bookmarks;
                            // The bookmarks field is added only when enabled and the PDF has
                            // bookmarks, with one bookmark title per line.
                            if (Get("indexbookmarks") == "true" && pdf.TryGetBookmarks(out bookmarks))
                                Add(doc, "bookmarks", string.Join("\n", bookmarks.GetNodes().Select(b => b.Title)));
                            if (Get("indexannotations") == "true")
                                Add(doc, "annotations", string.Join("\n", pages.SelectMany(p => p.GetAnnotations()).Select(a => a.Content)));
                            XmpMetadata xmp;
                            // For each name in xmpfields, the values of all XMP elements with that
                            // local name are joined. Add then skips names that match nothing.
                            if (Get("indexxmp") == "true" && pdf.TryGetXmpMetadata(out xmp))
                                foreach (string name in Get("xmpfields").Split(';').Where(n => n != ""))
                                    Add(doc, name, string.Join("\n", xmp.GetXDocument().Descendants().Where(e => e.Name.LocalName == name).Select(e => e.Value)));
                            if (Get("thumbnails") == "true")
                            {
                                // A PDF with no pages makes this throw, and the per-file catch
                                // logs it.
                                Page page = pages[0];
                                // The thumbnail is named after the count of documents added so
                                // far, so the first indexed file gets 0.jpg. The width is 100 and
                                // the height keeps the page's ratio: for a 612 by 792 page,
                                // 100*792/612 is 129.4, which truncates to 129.
                                thumbnail = Path.Combine(P(Get("thumbnailfolder")), count + ".jpg");
                                PdfThumbnail.Thumbnail.Save(file, 1, thumbnail, 100, (int)(100 * page.Height / page.Width));
                            }
                        }
                    }
                    else
                        doc.Add(new Field("contents", search.stripSpecialXMLCharacters(File.ReadAllText(file)), Field.Index.TOKENIZED));
                    // The title and thumbnailpath fields are added to every document, and both are
                    // empty for files that are not PDFs.
                    doc.Add(new Field("title", search.stripSpecialXMLCharacters(title), Field.Index.UN_TOKENIZED));
                    doc.Add(new Field("thumbnailpath", thumbnail, Field.Index.UN_TOKENIZED));
                    writer.AddDocument(doc);
                    count++;
                    if (detail) Log("Indexed " + file);
                }
                catch (Exception ex)
                {
                    Log("Error: " + file + ": " + ex.Message);
                }
            }
            // Optimizing runs once, after all files have been added.
            if (Get("alwaysoptimize") == "true") writer.Optimize();
            return count;
        }

        /// <summary>
        /// A null or empty value adds no field at all.
        /// </summary>
        static void Add(Document doc, string name, string value)
        {
            if (!string.IsNullOrEmpty(value)) doc.Add(new Field(name, search.stripSpecialXMLCharacters(value), Field.Index.TOKENIZED));
        }

        static string Get(string name)
        {
            // SelectSingleNode returns null for an element that is absent, so a missing setting
            // throws here.
            return config.SelectSingleNode("/collection/" + name).InnerText;
        }

        static void Set(string name, string value)
        {
            config.SelectSingleNode("/collection/" + name).InnerText = value;
        }

        // Paths the site saves are written with "\", which this platform may not take.
        static string P(string path)
        {
            // For example, "collections\1001\index" becomes "collections/1001/index" where the
            // separator is '/'.
            return path.Replace('\\', Path.DirectorySeparatorChar);
        }

        static void Log(string line)
        {
            // Log lines use the same timestamp format that Main writes to lastupdated.
            log.WriteLine(DateTime.Now.ToString("dd-MMM-yyyy HH:mm:ss") + " " + line);
        }
    }
}
