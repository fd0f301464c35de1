// Stand-in for the older Lucene.Net API (an index opened by its folder path, Hits, Field.Index), which no
// served package has: the members the site and the indexer call, each handing the work on to Lucene.Net 4.8.
// The 4.8 assemblies come in under the alias Lucene48 and stay out of the callers' compile.
extern alias Lucene48;
using System.IO;
using L = Lucene48::Lucene.Net;
using V = Lucene48::Lucene.Net.Util.LuceneVersion;

namespace Lucene.Net.Util
{
    public static class Folder
    {
        public static L.Store.Directory Open(string path) { return L.Store.FSDirectory.Open(path); }
    }
}

namespace Lucene.Net.Analysis
{
    public class Analyzer
    {
        internal L.Analysis.Analyzer a;
        public TokenStream TokenStream(string field, TextReader reader) { return new TokenStream { s = a.GetTokenStream(field, reader) }; }
    }
    public sealed class TokenStream { internal L.Analysis.TokenStream s; }
}

namespace Lucene.Net.Analysis.Standard
{
    public class StandardAnalyzer : Analyzer
    {
        public StandardAnalyzer() { a = new L.Analysis.Standard.StandardAnalyzer(V.LUCENE_48); }
    }
}

namespace Lucene.Net.Documents
{
    public class Document
    {
        internal L.Documents.Document d;
        public Document() { d = new L.Documents.Document(); }
        internal Document(L.Documents.Document doc) { d = doc; }
        public void Add(Field f) { d.Add(f.f); }
        public string Get(string name) { return d.Get(name); }
    }
    // Every field is stored; UN_TOKENIZED keeps the value as one term, so it sorts as a string or as an int.
    public class Field
    {
        /// <summary>
        /// Only these two settings exist here, unlike the older Field.Index, which also had NO and
        /// NO_NORMS, so every field added through this stub is indexed as well as stored.
        /// </summary>
        public enum Index { TOKENIZED, UN_TOKENIZED }
        internal L.Documents.Field f;
        public Field(string name, string value, Index index)
        {
            f = index == Index.TOKENIZED ? (L.Documents.Field)new L.Documents.TextField(name, value, L.Documents.Field.Store.YES)
                : new L.Documents.StringField(name, value, L.Documents.Field.Store.YES);
        }
    }
}

namespace Lucene.Net.Index
{
    using Lucene.Net.Analysis;
    using Lucene.Net.Documents;
    using Lucene.Net.Util;

    public class IndexWriter
    {
        L.Index.IndexWriter w;
        public IndexWriter(string path, Analyzer analyzer, bool create)
        {
            var c = new L.Index.IndexWriterConfig(V.LUCENE_48, analyzer.a);
            c.OpenMode = create ? L.Index.OpenMode.CREATE : L.Index.OpenMode.APPEND;
            w = new L.Index.IndexWriter(Folder.Open(path), c);
        }
        public void SetMaxBufferedDocs(int n) { w.Config.MaxBufferedDocs = n; }
        public void AddDocument(Document doc) { w.AddDocument(doc.d); }
        public void Optimize() { w.ForceMerge(1); }
        public void Close() { var d = w.Directory; w.Dispose(); d.Dispose(); }
    }

    public class IndexReader
    {
        internal L.Index.DirectoryReader r;
        public static IndexReader Open(string path) { return new IndexReader { r = L.Index.DirectoryReader.Open(Folder.Open(path)) }; }
        public int MaxDoc() { return r.MaxDoc; }
        public void Close() { var d = r.Directory; r.Dispose(); d.Dispose(); }
    }
}

namespace Lucene.Net.QueryParsers
{
    using Lucene.Net.Analysis;
    using Lucene.Net.Search;
    using C = Lucene48::Lucene.Net.QueryParsers.Classic;

    public class QueryParser
    {
        public const int DEFAULT_OPERATOR_OR = 0, DEFAULT_OPERATOR_AND = 1;
        C.QueryParser p;
        public QueryParser(string field, Analyzer analyzer) { p = new C.QueryParser(V.LUCENE_48, field, analyzer.a); }
        public void SetOperator(int op) { p.DefaultOperator = op == DEFAULT_OPERATOR_AND ? C.Operator.AND : C.Operator.OR; }
        public Query Parse(string query) { return new Query { q = p.Parse(query) }; }
    }
}

namespace Lucene.Net.Search
{
    using Lucene.Net.Documents;
    using Lucene.Net.Index;

    public class Query { internal L.Search.Query q; }

    public class SortField
    {
        public const int STRING = 3, INT = 4;
        internal L.Search.SortField f;
        public SortField(string field, int type, bool reverse)
        {
            // Any type code other than INT sorts as a string here, whereas the older SortField
            // also took codes such as FLOAT, LONG and DOUBLE and sorted them as numbers.
            f = new L.Search.SortField(field, type == INT ? L.Search.SortFieldType.INT32 : L.Search.SortFieldType.STRING, reverse);
        }
    }

    public class Sort
    {
        internal L.Search.Sort s;
        public Sort(SortField[] fields) { s = new L.Search.Sort(System.Array.ConvertAll(fields, x => x.f)); }
    }

    // All hits of a search, best (or first in sort order) first.
    public class Hits
    {
        L.Search.IndexSearcher s;
        L.Search.TopDocs t;
        internal Hits(L.Search.IndexSearcher searcher, L.Search.TopDocs top) { s = searcher; t = top; }
        public int Length() { return t.ScoreDocs.Length; }
        public Document Doc(int n) { return new Document(s.Doc(t.ScoreDocs[n].Doc)); }
    }

    public class IndexSearcher
    {
        IndexReader r;
        L.Search.IndexSearcher s;
        public IndexSearcher(string path) { r = IndexReader.Open(path); s = new L.Search.IndexSearcher(r.r); }
        int All() { return System.Math.Max(1, r.MaxDoc()); }
        /// <summary>
        /// All matches are gathered in one search, up to MaxDoc, instead of being fetched lazily as
        /// the older Hits did; the count stays at least 1 because Lucene.Net 4.8 rejects a request
        /// for zero hits.
        /// </summary>
        public Hits Search(Query query) { return new Hits(s, s.Search(query.q, All())); }
        public Hits Search(Query query, Sort sort) { return new Hits(s, s.Search(query.q, All(), sort.s)); }
        public void Close() { r.Close(); }
    }
}

namespace Lucene.Net.Search.Highlight
{
    using Lucene.Net.Analysis;
    using H = Lucene48::Lucene.Net.Search.Highlight;

    public class QueryScorer { internal H.QueryScorer s; public QueryScorer(Query query) { s = new H.QueryScorer(query.q); } }
    public class SimpleFragmenter { internal H.SimpleFragmenter f; public SimpleFragmenter(int size) { f = new H.SimpleFragmenter(size); } }

    public class Highlighter
    {
        H.Highlighter h;
        public Highlighter(QueryScorer scorer) { h = new H.Highlighter(scorer.s); }
        public void SetTextFragmenter(SimpleFragmenter f) { h.TextFragmenter = f.f; }
        public void SetMaxDocBytesToAnalyze(int n) { h.MaxDocCharsToAnalyze = n; }
        public string GetBestFragments(TokenStream tokenStream, string text, int n, string delimiter)
        {
            return h.GetBestFragments(tokenStream.s, text, n, delimiter);
        }
    }
}
