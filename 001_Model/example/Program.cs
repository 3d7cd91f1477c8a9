// The Model library's example: users listed by their logins, and one visit.
using System;
using Model;
using 访客管理系统;

static class Program
{
    static void Main()
    {
        // Only the first user sets SettingPms, TeamPms and OperatorPms; the other two leave them
        // at their default values.
        var users = new[]
        {
            new User { UserID = "admin", SettingPms = 1, TeamPms = 1, OperatorPms = 1 },
            new User { UserID = "guard" },
            new User { UserID = "clerk" },
        };
        // Console.WriteLine(object) prints each user's ToString, which the tests expect to be its
        // UserID.
        foreach (User user in users)
            Console.WriteLine(user);

        var visit = new VisitTimes { AutoID = 1, VisitorID = 7, VisitTime = DateTime.Now, Cards = 2 };
        // The time format keeps minutes but drops seconds, in 24-hour form.
        Console.WriteLine("visitor {0} at {1:yyyy-MM-dd HH:mm}, cards {2}", visit.VisitorID, visit.VisitTime, visit.Cards);
    }
}
