/*
 * Lists a fixed TempTree through ListDirectory with name, attribute, size and combined conditions.
 * The tree holds four top-level files of known sizes, sub with a file in it, and an empty .secret
 * folder. List returns only the top-level names, sorted ordinally, so dots come before upper case
 * and upper case before lower case.
 */
using System.IO;
using System.Linq;
using Xunit;

namespace Quatezo.IO.Tests
{
    public class ListingTests : System.IDisposable
    {
        readonly TempTree tree = new TempTree();
        readonly DiskFileSystem disk = new DiskFileSystem();

        public ListingTests()
        {
            tree.Write("a.txt", "1234");
            tree.Write("B.TXT", "123456789012");
            tree.Write("c.log", "12");
            tree.Write(".hidden.txt", "123");
            tree.Write("sub/inner.txt", "x");
            tree.Dir(".secret");
        }

        public void Dispose()
        {
            tree.Dispose();
        }

        string[] List(SearchCondition condition, bool alwaysIncludeDirectories = false)
        {
            return disk.ListDirectory(tree.Root, condition, alwaysIncludeDirectories).Cast<IFileInfo>().Select(f => f.Name).OrderBy(n => n, System.StringComparer.Ordinal).ToArray();
        }

        [Fact]
        public void ListsWhatTheMasksMatchAndCountsEveryEntry()
        {
            IFileInfoCollection all = disk.ListDirectory(tree.Root, new NameSearchCondition("*.txt;*.log"));
            // Masks are separated by semicolons and match without regard to case, so B.TXT is in;
            // UnfilteredCount counts all six top-level entries, folders included, though none of
            // them match.
            Assert.Equal(new[] { ".hidden.txt", "B.TXT", "a.txt", "c.log" }, List(new NameSearchCondition("*.txt;*.log")));
            Assert.Equal(6, all.UnfilteredCount);
            // With a leading colon B.TXT drops out, so the match becomes case-sensitive.
            Assert.Equal(new[] { ".hidden.txt", "a.txt" }, List(new NameSearchCondition(":*.txt")));
            Assert.Equal(new[] { "B.TXT", "a.txt" }, List(new NameSearchCondition("?.txt")));
            // A mask string converts to a name condition.
            Assert.Equal(new[] { "c.log" }, List("*.log"));
            // alwaysIncludeDirectories lists both folders though neither matches a.*.
            Assert.Equal(new[] { ".secret", "a.txt", "sub" }, List(new NameSearchCondition("a.*"), true));
        }

        [Fact]
        public void AttributeAndSizeConditionsSelectEntries()
        {
            Assert.Equal(new[] { ".secret", "sub" }, List(new AttributeSearchCondition(FileAttributes.Directory)));
            // TempTree sets no attributes, yet .hidden.txt counts as Hidden: the leading dot marks
            // it.
            Assert.Contains(".hidden.txt", List(new AttributeSearchCondition(FileAttributes.Hidden)));
            Assert.DoesNotContain("a.txt", List(new AttributeSearchCondition(FileAttributes.Hidden)));
            // Both bounds count: 2 and 4 bytes are in, 3 bytes too, 12 bytes out.
            Assert.Equal(new[] { ".hidden.txt", "a.txt", "c.log" }, List(new SizeSearchCondition(2, 4)));
        }

        [Fact]
        public void CombinedConditionsApplyEachChildToItsOwnFileTypes()
        {
            var txt = new NameSearchCondition("*.txt", SearchConditionFileTypes.File);
            // In the AND below, B.TXT fails the size bound at 12 bytes and c.log fails the mask.
            var small = new SizeSearchCondition(0, 5);
            // The file-only children leave the directories in.
            Assert.Equal(new[] { ".hidden.txt", ".secret", "a.txt", "sub" }, List(new AndSearchCondition(txt, small)));
            // A mask string stands for a name condition, which also applies to the directories.
            Assert.Equal(new[] { ".hidden.txt", "B.TXT", "a.txt", "c.log" }, List(new OrSearchCondition("*.log", txt)));
            // A null child is rejected with ArgumentOutOfRangeException.
            Assert.Throws<System.ArgumentOutOfRangeException>(() => new AndSearchCondition(txt, null));
            // The subtraction that hides hidden folders keeps hidden files.
            SearchCondition visible = new NameSearchCondition("*") - new AttributeSearchCondition(FileAttributes.Hidden, SearchConditionFileTypes.Directory);
            // .secret, a hidden folder, is removed, while sub stays.
            Assert.Equal(new[] { ".hidden.txt", "B.TXT", "a.txt", "c.log", "sub" }, List(visible));
        }
    }
}
