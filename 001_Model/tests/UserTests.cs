/*
 * Checks through a WinForms ListBox that each User shows as its UserID; with no DisplayMember set,
 * GetItemText uses the item's ToString.
 */
using System.Windows.Forms;
using Model;
using Xunit;

public class UserTests
{
    [Fact]
    public void ListControlShowsEachUsersLogin()
    {
        using (var list = new ListBox())
        {
            list.Items.Add(new User { UserID = "admin" });
            list.Items.Add(new User { UserID = "guard" });
            Assert.Equal("admin", list.GetItemText(list.Items[0]));
            Assert.Equal("guard", list.GetItemText(list.Items[1]));
        }
    }
}
