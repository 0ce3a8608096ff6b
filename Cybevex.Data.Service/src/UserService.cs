/*
 * Reads users and saves them through a context held by each instance. GetUser by guid also loads
 * groups, roles and address, while GetUser by id loads only groups and roles. Update treats UserId
 * 0 as a new user and adds it only when the licence is valid and the unit has fewer saved users
 * than NumUsersAllowed. It returns false when the add is blocked. Any other user is attached as
 * modified, and each Update and Delete call saves.
 */
using System;
using System.Linq;
using System.Data.Entity;
using System.Linq.Expressions;
using Cybevex.Model;

namespace Cybevex.Data.Service
{
    public class UserService
    {
        private CybevexCatalog db = new CybevexCatalog();

        public User GetUser(Guid userGuid)
        {
            return db.Users
                .Include(g => g.Groups)
                .Include(r => r.Roles)
                .Include(a => a.AddressDetails)
                .FirstOrDefault(u => u.UserGuid == userGuid);
        }

        public User GetUser(int userId)
        {
            return db.Users
                .Include(g => g.Groups)
                .Include(r => r.Roles)
                .FirstOrDefault(u => u.UserId == userId);
        }

        /// <summary>
        /// Returns a composable query ordered by Username, so a Count such as the one in Update
        /// runs in the database.
        /// </summary>
        public IQueryable<User> GetUsers(Guid businessUnitGuid)
        {
            return (from User u in db.Users
                    where u.BusinessUnitGuid == businessUnitGuid
                    orderby u.Username
                    select u);
        }

        /// <summary>
        /// Disabled users are left out here, unlike GetUsers.
        /// </summary>
        public IQueryable<UserAi> GetUsersAi(Guid businessUnitGuid)
        {
            return (from UserAi u in db.UsersAi
                    where u.BusinessUnitGuid == businessUnitGuid
                          && u.Disabled == false
                    select u);
        }

        [Obsolete("Use Controller.UserController.FindUserByUsername instead")]
        public User FindUserByUsername(string username)
        {
            return Controller.UserController.FindUserByUsername(username);
        }

        public bool Update(User user)
        {
            var maxUsersExceeded = false;
            if (user.UserId == 0)
            {
                var groupService = new GroupService();
                var license = Controller.LicenseController.GetLicense(user.BusinessUnitGuid);
                if (!license.IsValid)
                {
                    maxUsersExceeded = true;
                }

                // Only users with UserId above zero are counted. With NumUsersAllowed 5 and five
                // saved users, 5 >= 5 blocks the add.
                if (GetUsers(user.BusinessUnitGuid).Count(u => u.UserId > 0) >= license.NumUsersAllowed)
                {
                    maxUsersExceeded = true;
                }

                if (!maxUsersExceeded)
                {
                    if (user.UserGuid == Guid.Empty)
                    {
                        user.UserGuid = System.Guid.NewGuid();
                    }

                    if (user.AddressDetails == null)
                    {
                        user.AddressDetails = new Address();
                    }

                    db.Users.Add(user);
                    // Auto-assigned groups are attached after the user is added so they are stored
                    // with it in the same SaveChanges.
                    user.Groups.AddRange(groupService.GetAutoAssignedGroups(user.BusinessUnitGuid));
                }
            }
            else
            {
                db.Entry(user).State = EntityState.Modified;
            }

            // SaveChanges still runs when the add was blocked, writing any other pending changes
            // on this context.
            db.SaveChanges();
            return !maxUsersExceeded;
        }

        public void Delete(Guid id)
        {
            // Single throws when no user, or more than one user, has this guid.
            db.Users.Remove(db.Users.Single(u => u.UserGuid == id));
            db.SaveChanges();
        }
    }
}
