/*
 * Keeps the application, server, user, host and wildcard tables of the group administrator in
 * step. List methods return DataSets for display, while add, update and delete methods change one
 * entity together with the rows that refer to it. Reads go through ExcecuteDataSet, which opens
 * its own default database, but every write uses the Database and DbTransaction the caller passes:
 * the caller opens the transaction, calls one or more methods, then commits or rolls back. Write
 * statements are mostly passed through SetLanguageToQuery, and their values go in as DbParameters.
 * An entity's old key arrives in a "Hidden" argument, which chooses insert, update, move or add
 * and lets a rename reach junction and wildcard rows. The class has no fields, so calls share
 * nothing but the database and the transaction.
 */
using System;
using System.Data;
using System.Data.Common;
using Microsoft.Practices.EnterpriseLibrary.Data;

namespace Group_Administrator
{
    /// <summary>
    /// Data access for the license-administration tables. List methods read committed data on their
    /// own connection. All add, update and delete methods run inside the caller's transaction and
    /// either return true or throw.
    /// </summary>
    public class clsGroupAdminData
    {
        /// <summary>
        /// Applications sorted by name, with description and licence limit.
        /// </summary>
        public DataSet GetAppNameList()
        {
            // The catch only rethrows with throw;, so a query or connection exception reaches the
            // caller unchanged, and the method returns either a DataSet or nothing at all.
            try
            {
                // Columns come back in the order AppName, Description, MaxLic, sorted by AppName,
                // so a caller binding by position or showing the rows in order gets a fixed
                // layout.
                string strQuery = "SELECT AppName,Description,MaxLic FROM tblAppName ORDER BY AppName";
                // ExcecuteDataSet adds the language prefix itself, so query texts passed to it are
                // written without one.
                return ExcecuteDataSet(strQuery, "GetAppNameList");
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Returns application groups sorted by AppGroupName with their description and MaxLic,
        /// read the same way as the application list.
        /// </summary>
        public DataSet GetAppGroupList()
        {
            string strQuery = "SELECT AppGroupName,Description,MaxLic FROM tblAppGroups ORDER BY AppGroupName";
            return ExcecuteDataSet(strQuery, "GetAppGroupList");
        }

        /// <summary>
        /// Every application with its groups. The LEFT JOIN keeps applications that have no group,
        /// with a NULL group name.
        /// </summary>
        public DataSet GetAppGroupJunctionList()
        {
            // An application in several groups gives one row per group, and the ORDER BY keeps
            // those rows together. For example, an application in two groups appears twice, and
            // one in no group appears once with a NULL AppGroupName.
            string strQuery = "SELECT tblAppName.AppName,tblAppGroupsJunction.AppGroupName FROM tblAppName LEFT JOIN tblAppGroupsJunction ON tblAppName.AppName = tblAppGroupsJunction.AppName ORDER BY tblAppName.AppName";
            return ExcecuteDataSet(strQuery, "GetAppGroupJunctionList");
        }

        /// <summary>
        /// Only applications with no membership. The empty group column gives the result the same
        /// shape as the full junction list.
        /// </summary>
        public DataSet GetAppGroupJunctionListFiltered()
        {
            // The missing group is an empty string here, while the full junction list gives NULL
            // for the same case, so code that tests for "no group" across both lists has to accept
            // either value.
            string strQuery = "SELECT AppName,'' AS AppGroupName FROM tblAppName WHERE appname NOT IN (SELECT AppName FROM tblAppGroupsJunction) ORDER BY AppName";
            return ExcecuteDataSet(strQuery, "GetAppGroupJunctionList");
        }

        /// <summary>
        /// Adds or edits one application inside the caller's transaction. Example: hidden 'Old',
        /// name 'New', with 'Old' stored → that row becomes 'New' with the new description and
        /// limit, then every membership row under 'Old' is renamed to 'New'. With hidden 'Old' but
        /// no such row, the same values are inserted. With an empty hidden name, a plain insert
        /// runs.
        /// </summary>
        public bool AddUpdateAppName(Database db, DbTransaction transaction, string strAppName, string strAppDesc, int MaxLic, string strAppNameHidden)
        {
            string strQuery = string.Empty;
            // strQuery1 also acts as a flag. It is set only on the update path, and the test after
            // the main statement runs the membership rename only when it is non-empty.
            string strQuery1 = string.Empty;
            // Every statement below takes the caller's transaction, so nothing here commits, and
            // the caller's rollback undoes the application row and its renamed memberships
            // together.
            try
            {
                DbCommand cmd;
                DbParameter prm;

                // An empty hidden name means a new entry. A non-empty one is the name before
                // editing. A renamed application keeps its place, because the update filters on
                // that old name.
                if (strAppNameHidden != string.Empty)
                {
                    // The old name, not the new one, decides the path. A row that already holds
                    // the new name plays no part in this check.
                    strQuery = "SELECT Count(AppName) FROM tblAppName WHERE AppName=@AppNameHidden";
                    strQuery = SetLanguageToQuery(db, strQuery);
                    cmd = db.GetSqlStringCommand(strQuery);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.String;
                    prm.ParameterName = "@AppNameHidden";
                    prm.Value = strAppNameHidden;
                    cmd.Parameters.Add(prm);
                    // The count runs in the same transaction, so it sees rows inserted or renamed
                    // earlier in that transaction even though they are not yet committed.
                    object objCount = db.ExecuteScalar(cmd, transaction);

                    // COUNT returns a boxed int. Zero or DBNull means the old name no longer
                    // exists, so the edited values are inserted as a new row instead of updated.
                    if ((objCount.Equals(DBNull.Value)) || (objCount.Equals(0)))
                    {
                        strQuery = "INSERT INTO tblAppName (AppName,Description,MaxLic) VALUES(@AppName,@Description,@MaxLic)";
                    }
                    else
                    {
                        // AppName itself can change here, so the rows of tblAppGroupsJunction
                        // that carry the old name are renamed after it.
                        strQuery = "UPDATE  tblAppName SET AppName=@AppName,Description=@Description,MaxLic=@MaxLic WHERE AppName=@AppNameHidden";
                        // This text is prefixed when it is built and is run later as it stands.
                        // Passing it through SetLanguageToQuery again at the rename step would put
                        // the SET LANGUAGE statement in twice.
                        strQuery1 = SetLanguageToQuery(db, "UPDATE tblAppGroupsJunction SET AppName=@AppName WHERE AppName=@AppNameHidden");
                    }
                    // The prefix is added once, to whichever of the insert or update texts was
                    // chosen above.
                    strQuery = SetLanguageToQuery(db, strQuery);
                    cmd = db.GetSqlStringCommand(strQuery);
                    // Parameters are added in the order their placeholders appear in the UPDATE
                    // text: @AppName, @Description, @MaxLic, then @AppNameHidden from the WHERE
                    // clause. The OleDb provider binds parameters by position rather than by name,
                    // so under it this order is what ties each value to its placeholder.
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.String;
                    prm.ParameterName = "@AppName";
                    prm.Value = strAppName;
                    cmd.Parameters.Add(prm);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.String;
                    prm.ParameterName = "@Description";
                    prm.Value = strAppDesc;
                    cmd.Parameters.Add(prm);
                    prm = cmd.CreateParameter();
                    // MaxLic is sent as an Int32 parameter straight from the int argument, so no
                    // text conversion happens on the way in.
                    prm.DbType = DbType.Int32;
                    prm.ParameterName = "@MaxLic";
                    prm.Value = MaxLic;
                    cmd.Parameters.Add(prm);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.String;
                    prm.ParameterName = "@AppNameHidden";
                    prm.Value = strAppNameHidden;
                    cmd.Parameters.Add(prm);
                    // The hidden-name parameter is also added for the insert. The insert text does
                    // not use it.
                    db.ExecuteNonQuery(cmd, transaction);

                    // strQuery1 is non-empty only on the rename path, whose memberships follow the
                    // new name.
                    if (strQuery1 != string.Empty)
                    {
                        // A fresh command is built for the rename with only the two parameters its
                        // text uses, so no description or limit value carries over from the main
                        // command.
                        cmd = db.GetSqlStringCommand(strQuery1);
                        prm = cmd.CreateParameter();
                        prm.DbType = DbType.String;
                        prm.ParameterName = "@AppName";
                        prm.Value = strAppName;
                        cmd.Parameters.Add(prm);
                        prm = cmd.CreateParameter();
                        prm.DbType = DbType.String;
                        prm.ParameterName = "@AppNameHidden";
                        prm.Value = strAppNameHidden;
                        cmd.Parameters.Add(prm);
                        db.ExecuteNonQuery(cmd, transaction);
                    }
                }
                else
                {
                    // No existence check is made on this path. Whether a second row with the same
                    // AppName is accepted depends on the table's constraints, and a rejected
                    // insert throws out of the method.
                    strQuery = "INSERT INTO tblAppName (AppName,Description,MaxLic) VALUES(@AppName,@Description,@MaxLic)";
                    strQuery = SetLanguageToQuery(db, strQuery);
                    cmd = db.GetSqlStringCommand(strQuery);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.String;
                    prm.ParameterName = "@AppName";
                    prm.Value = strAppName;
                    cmd.Parameters.Add(prm);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.String;
                    prm.ParameterName = "@Description";
                    prm.Value = strAppDesc;
                    cmd.Parameters.Add(prm);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.Int32;
                    prm.ParameterName = "@MaxLic";
                    prm.Value = MaxLic;
                    cmd.Parameters.Add(prm);
                    db.ExecuteNonQuery(cmd, transaction);
                }
            }
            catch (Exception ex)
            {
                // A failure is passed back to the caller, which owns the transaction and decides
                // whether to roll back. The method has no false result.
                throw ex;
            }
            // True is reached only after every chosen statement has run, so it tells the caller
            // nothing beyond the absence of an exception.
            return true;
        }

        /// <summary>
        /// Adds or edits one application group. On a rename with hidden 'Old' and group 'New',
        /// three statements run in order inside the caller's transaction: the tblAppGroups row is
        /// renamed, Feature wildcard rules with ItemGroup 'Old' are set to 'New', and
        /// tblAppGroupsJunction rows follow. An empty hidden name inserts, and so does a hidden
        /// name with no matching row.
        /// </summary>
        public bool AddUpdateAppGroupName(Database db, DbTransaction transaction, string strAppGroup, string strAppGroupDesc, int MaxLic, string strAppGroupHidden)
        {
            string strQuery = string.Empty;
            // strQuery1 holds the wildcard rename on the update path and is empty otherwise. That
            // emptiness alone keeps both follow-up renames from running after an insert.
            string strQuery1 = string.Empty;
            try
            {
                DbCommand cmd;
                DbParameter prm;

                // An empty hidden group name means a new group. A non-empty one is the group's
                // name before the edit.
                if (strAppGroupHidden != string.Empty)
                {
                    // The lookup uses the group's old name, so the check is made against the row
                    // as it stood before the edit.
                    strQuery = "SELECT Count(AppGroupName) FROM tblAppGroups WHERE AppGroupName=@AppGroupNameHidden";
                    strQuery = SetLanguageToQuery(db, strQuery);
                    cmd = db.GetSqlStringCommand(strQuery);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.String;
                    prm.ParameterName = "@AppGroupNameHidden";
                    prm.Value = strAppGroupHidden;
                    cmd.Parameters.Add(prm);
                    // The count comes from the caller's transaction and therefore includes any
                    // uncommitted group changes made earlier in it.
                    object objCount = db.ExecuteScalar(cmd, transaction);

                    // When the old group row is gone, the values are inserted instead. The
                    // wildcard and junction renames are skipped because strQuery1 stays empty.
                    if ((objCount.Equals(DBNull.Value)) || (objCount.Equals(0)))
                    {
                        strQuery = "INSERT INTO tblAppGroups (AppGroupName,Description,MaxLic) VALUES(@AppGroupName,@Description,@MaxLic)";
                    }
                    else
                    {
                        strQuery = "UPDATE  tblAppGroups SET AppGroupName=@AppGroupName,Description=@Description,MaxLic=@MaxLic WHERE AppGroupName=@AppGroupNameHidden";
                        // A rename must carry over to the wildcard rules that point at the group.
                        // This is limited to ItemType 'Feature', the type used for application
                        // groups. The statement is built here and run only after the group row
                        // itself has been updated.
                        strQuery1 = "UPDATE tblWildcard SET ItemGroup=@AppGroupName WHERE ItemGroup=@AppGroupNameHidden AND ItemType='Feature'";
                        // The prefix goes on when the text is built, and the command at the rename
                        // step uses the text as it stands.
                        strQuery1 = SetLanguageToQuery(db, strQuery1);
                    }
                    // The chosen insert or update text gets its single language prefix here.
                    strQuery = SetLanguageToQuery(db, strQuery);
                    cmd = db.GetSqlStringCommand(strQuery);
                    // Parameters follow the UPDATE placeholders in order: @AppGroupName,
                    // @Description, @MaxLic, @AppGroupNameHidden. The insert text uses the first
                    // three and ignores the last.
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.String;
                    prm.ParameterName = "@AppGroupName";
                    prm.Value = strAppGroup;
                    cmd.Parameters.Add(prm);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.String;
                    prm.ParameterName = "@Description";
                    prm.Value = strAppGroupDesc;
                    cmd.Parameters.Add(prm);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.Int32;
                    prm.ParameterName = "@MaxLic";
                    prm.Value = MaxLic;
                    cmd.Parameters.Add(prm);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.String;
                    prm.ParameterName = "@AppGroupNameHidden";
                    prm.Value = strAppGroupHidden;
                    cmd.Parameters.Add(prm);
                    // The group row is written first. The wildcard and membership renames below
                    // read nothing from it, but all three share the caller's transaction and are
                    // undone together on rollback.
                    db.ExecuteNonQuery(cmd, transaction);

                    // strQuery1 is non-empty only on the rename path. A new group has no wildcard
                    // rules or memberships to carry over.
                    if (strQuery1 != string.Empty)
                    {
                        cmd = db.GetSqlStringCommand(strQuery1);
                        prm = cmd.CreateParameter();
                        prm.DbType = DbType.String;
                        prm.ParameterName = "@AppGroupName";
                        prm.Value = strAppGroup;
                        cmd.Parameters.Add(prm);
                        prm = cmd.CreateParameter();
                        prm.DbType = DbType.String;
                        prm.ParameterName = "@AppGroupNameHidden";
                        prm.Value = strAppGroupHidden;
                        cmd.Parameters.Add(prm);
                        // The wildcard rules are renamed at this point, so strQuery1 is free to be
                        // reused for the junction rename.
                        db.ExecuteNonQuery(cmd, transaction);

                        // Application memberships hold the group by name, so a rename has to
                        // rewrite every matching junction row as well. Otherwise those memberships
                        // would point at a name that no longer exists.
                        strQuery1 = " UPDATE tblAppGroupsJunction SET AppGroupName=@AppGroupName WHERE AppGroupName=@AppGroupNameHidden ";
                        // The WHERE clause has no AppName condition, so every application's
                        // membership in the old group is renamed.
                        strQuery1 = SetLanguageToQuery(db, strQuery1);
                        cmd = db.GetSqlStringCommand(strQuery1);
                        prm = cmd.CreateParameter();
                        prm.DbType = DbType.String;
                        prm.ParameterName = "@AppGroupName";
                        prm.Value = strAppGroup;
                        cmd.Parameters.Add(prm);
                        prm = cmd.CreateParameter();
                        prm.DbType = DbType.String;
                        prm.ParameterName = "@AppGroupNameHidden";
                        prm.Value = strAppGroupHidden;
                        cmd.Parameters.Add(prm);
                        db.ExecuteNonQuery(cmd, transaction);
                    }

                }
                else
                {
                    // A new group is inserted without a check for an existing row of the same
                    // name. A constraint failure throws to the caller.
                    strQuery = "INSERT INTO tblAppGroups (AppGroupName,Description,MaxLic) VALUES(@AppGroupName,@Description,@MaxLic)";
                    strQuery = SetLanguageToQuery(db, strQuery);
                    cmd = db.GetSqlStringCommand(strQuery);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.String;
                    prm.ParameterName = "@AppGroupName";
                    prm.Value = strAppGroup;
                    cmd.Parameters.Add(prm);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.String;
                    prm.ParameterName = "@Description";
                    prm.Value = strAppGroupDesc;
                    cmd.Parameters.Add(prm);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.Int32;
                    prm.ParameterName = "@MaxLic";
                    prm.Value = MaxLic;
                    cmd.Parameters.Add(prm);
                    db.ExecuteNonQuery(cmd, transaction);
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return true;
        }

        /// <summary>
        /// Applies one membership edit for an application, given the new group and the group shown
        /// before the edit. Worked cases: ('A','G2','G1') moves A's G1 row to G2 unless A is
        /// already in G2; ('A','None','G1') deletes A's G1 row; ('A','G2','') adds A to G2 if
        /// missing; ('A','None','') does nothing. Group names are stored directly in the junction,
        /// so no id lookup is needed.
        /// </summary>
        public bool AddUpdateAppGroupsJunction(Database db, DbTransaction transaction, string strAppName, string strAppGroup, string strAppGroupHidden)
        {
            string strQuery = string.Empty;
            // "None" in the group choice means no group, and from here on it is handled like an
            // empty string.
            if (strAppGroup == "None")
            {
                // From here on, an empty strAppGroup is the single test for "no new group", so a
                // caller passing "None" or an empty string gets the same outcome.
                strAppGroup = string.Empty;
            }

            try
            {
                DbCommand cmd;
                DbParameter prm;

                // There are four cases from new and old group: both set means move, only the old
                // set means remove, only the new set means add, neither set means do nothing.
                if (strAppGroup != string.Empty && strAppGroupHidden != string.Empty)
                {
                    // Counts the target pair, the application with its new group, before anything
                    // is moved.
                    strQuery = "SELECT Count(AppName) FROM tblAppGroupsJunction WHERE AppName=@AppName AND AppGroupName=@AppGroupName";
                    strQuery = SetLanguageToQuery(db, strQuery);
                    cmd = db.GetSqlStringCommand(strQuery);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.String;
                    prm.ParameterName = "@AppName";
                    prm.Value = strAppName;
                    cmd.Parameters.Add(prm);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.String;
                    prm.ParameterName = "@AppGroupName";
                    prm.Value = strAppGroup;
                    cmd.Parameters.Add(prm);
                    // The count runs in the caller's transaction, so a membership added earlier in
                    // it counts as existing.
                    object objCount = db.ExecuteScalar(cmd, transaction);

                    // A pair that already exists stops the method here, before the update. The row
                    // for the old group name is kept unchanged.
                    if ((objCount.Equals(DBNull.Value)) || (!objCount.Equals(0)))
                    {
                        return true;
                    }
                    // The WHERE clause selects only the application's row under the old group, so
                    // its other memberships stay as they are. AppName is set to the value it
                    // already has, so only AppGroupName changes. If no row has the old group, zero
                    // rows are updated and no membership is added.
                    strQuery = "UPDATE  tblAppGroupsJunction SET AppName=@AppName,AppGroupName=@AppGroupName WHERE AppName=@AppName AND AppGroupName=@AppGroupNameHidden";

                    strQuery = SetLanguageToQuery(db, strQuery);
                    cmd = db.GetSqlStringCommand(strQuery);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.String;
                    prm.ParameterName = "@AppName";
                    prm.Value = strAppName;
                    cmd.Parameters.Add(prm);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.String;
                    prm.ParameterName = "@AppGroupName";
                    prm.Value = strAppGroup;
                    cmd.Parameters.Add(prm);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.String;
                    prm.ParameterName = "@AppGroupNameHidden";
                    prm.Value = strAppGroupHidden;
                    cmd.Parameters.Add(prm);
                    // The number of changed rows is not checked, and the method returns true
                    // whether the old pair was found or not.
                    db.ExecuteNonQuery(cmd, transaction);
                }
                else if (strAppGroup == string.Empty && strAppGroupHidden != string.Empty)
                {
                    // A cleared group removes only the membership under the old group. Other
                    // memberships of the application remain.
                    strQuery = "DELETE FROM tblAppGroupsJunction WHERE AppName=@AppName AND AppGroupName=@AppGroupNameHidden";
                    strQuery = SetLanguageToQuery(db, strQuery);
                    cmd = db.GetSqlStringCommand(strQuery);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.String;
                    prm.ParameterName = "@AppName";
                    prm.Value = strAppName;
                    cmd.Parameters.Add(prm);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.String;
                    prm.ParameterName = "@AppGroupNameHidden";
                    prm.Value = strAppGroupHidden;
                    cmd.Parameters.Add(prm);
                    // Deleting a pair that does not exist changes nothing and raises no error.
                    db.ExecuteNonQuery(cmd, transaction);

                }
                else if (strAppGroup != string.Empty && strAppGroupHidden == string.Empty)
                {
                    // With no old group, the pair is checked first, so adding an existing
                    // membership does not create a second row.
                    strQuery = "SELECT Count(AppName) FROM tblAppGroupsJunction WHERE AppName=@AppName AND AppGroupName=@AppGroupName";
                    strQuery = SetLanguageToQuery(db, strQuery);
                    cmd = db.GetSqlStringCommand(strQuery);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.String;
                    prm.ParameterName = "@AppName";
                    prm.Value = strAppName;
                    cmd.Parameters.Add(prm);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.String;
                    prm.ParameterName = "@AppGroupName";
                    prm.Value = strAppGroup;
                    cmd.Parameters.Add(prm);
                    object objCount = db.ExecuteScalar(cmd, transaction);

                    // A zero or DBNull count takes the insert. Any other count takes the
                    // same-value update below.
                    if ((objCount.Equals(DBNull.Value)) || (objCount.Equals(0)))
                    {
                        // The insert has two columns only, because AppName and AppGroupName
                        // together are the membership.
                        strQuery = "INSERT INTO tblAppGroupsJunction (AppName,AppGroupName) VALUES(@AppName,@AppGroupName)";
                    }
                    else
                    {
                        // Only reached when the pair already exists. It rewrites the row with
                        // identical values, so the net effect is no change.
                        strQuery = "UPDATE  tblAppGroupsJunction SET AppName=@AppName,AppGroupName=@AppGroupName WHERE AppName=@AppName AND AppGroupName=@AppGroupName";
                    }
                    // Whichever text was chosen gets one prefix and the same two parameters,
                    // @AppName and @AppGroupName, which both texts use.
                    strQuery = SetLanguageToQuery(db, strQuery);
                    cmd = db.GetSqlStringCommand(strQuery);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.String;
                    prm.ParameterName = "@AppName";
                    prm.Value = strAppName;
                    cmd.Parameters.Add(prm);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.String;
                    prm.ParameterName = "@AppGroupName";
                    prm.Value = strAppGroup;
                    cmd.Parameters.Add(prm);
                    db.ExecuteNonQuery(cmd, transaction);
                }
                else if (strAppGroup == string.Empty && strAppGroupHidden == string.Empty)
                {
                    // Neither an old nor a new group means there is nothing to store.
                    return true;
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            // The three writing branches fall through to here, and the early returns give the same
            // true, so the result does not tell a change from a no-op.
            return true;
        }

        /// <summary>
        /// This deletes an application and all its group memberships. It always returns true;
        /// failures surface as exceptions.
        /// </summary>
        public bool DeleteAppName(Database db, DbTransaction transaction, string strAppName)
        {
            // blnResult becomes true only after both deletes have run. An exception leaves the
            // method before any return.
            bool blnResult = false;
            DbCommand cmd;
            // The text is built and prefixed before the try block. A failure there, such as a null
            // db, reaches the caller without passing the catch, with the same effect, because the
            // catch only passes exceptions on.
            string strQuery = "DELETE  FROM tblAppName WHERE AppName=@AppName";
            strQuery = SetLanguageToQuery(db, strQuery);
            try
            {
                cmd = db.GetSqlStringCommand(strQuery);
                DbParameter prm = cmd.CreateParameter();
                prm.DbType = DbType.String;
                prm.ParameterName = "@AppName";
                prm.Value = strAppName;
                cmd.Parameters.Add(prm);
                // Deleting a name that does not exist removes zero rows and raises no error, so
                // the junction delete still runs and the method still returns true.
                db.ExecuteNonQuery(cmd, transaction);
                // The junction is cleaned by AppName after the application row is gone. Both
                // deletes share the caller's transaction, so a failure in either can be rolled
                // back together.
                strQuery = "DELETE FROM tblAppGroupsJunction WHERE AppName=@AppName";
                strQuery = SetLanguageToQuery(db, strQuery);
                cmd = db.GetSqlStringCommand(strQuery);
                prm = cmd.CreateParameter();
                prm.DbType = DbType.String;
                prm.ParameterName = "@AppName";
                prm.Value = strAppName;
                cmd.Parameters.Add(prm);
                db.ExecuteNonQuery(cmd, transaction);
                blnResult = true;
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return blnResult;
        }

        /// <summary>
        /// This deletes an application group and every membership in it. Wildcard rules naming the
        /// group are not touched.
        /// </summary>
        public bool DeleteAppGroup(Database db, DbTransaction transaction, string strAppGroup)
        {
            // Set to true only after both the group row and its memberships have been deleted.
            bool blnResult = false;
            DbCommand cmd;
            string strQuery = "DELETE  FROM tblAppGroups WHERE AppGroupName=@AppGroupName";
            strQuery = SetLanguageToQuery(db, strQuery);
            try
            {
                cmd = db.GetSqlStringCommand(strQuery);
                DbParameter prm = cmd.CreateParameter();
                prm.DbType = DbType.String;
                prm.ParameterName = "@AppGroupName";
                prm.Value = strAppGroup;
                cmd.Parameters.Add(prm);
                // The group row goes first. The membership delete below matches on the name again
                // and not on anything read from that row, so the order does not affect which
                // junction rows are removed.
                db.ExecuteNonQuery(cmd, transaction);
                // Memberships for an application group are removed by name after the group itself.
                strQuery = "DELETE FROM tblAppGroupsJunction WHERE AppGroupName=@AppGroupName";
                strQuery = SetLanguageToQuery(db, strQuery);
                cmd = db.GetSqlStringCommand(strQuery);
                prm = cmd.CreateParameter();
                prm.DbType = DbType.String;
                prm.ParameterName = "@AppGroupName";
                prm.Value = strAppGroup;
                cmd.Parameters.Add(prm);
                db.ExecuteNonQuery(cmd, transaction);
                blnResult = true;
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return blnResult;
        }

        /// <summary>
        /// This removes one application-to-group pair. Nothing happens when the pair is absent.
        /// </summary>
        public bool DeleteAppGroupsJunction(Database db, DbTransaction transaction, string strAppName, string strAppGroup)
        {
            bool blnResult = false;
            DbCommand cmd;
            // Both AppName and AppGroupName must match. The "None" translation of
            // AddUpdateAppGroupsJunction is not applied here, so "None" is compared like any other
            // group name.
            string strQuery = "DELETE FROM tblAppGroupsJunction WHERE AppName=@AppName AND AppGroupName=@AppGroupName";
            strQuery = SetLanguageToQuery(db, strQuery);
            try
            {
                cmd = db.GetSqlStringCommand(strQuery);
                DbParameter prm = cmd.CreateParameter();
                prm.DbType = DbType.String;
                prm.ParameterName = "@AppName";
                prm.Value = strAppName;
                cmd.Parameters.Add(prm);
                prm = cmd.CreateParameter();
                prm.DbType = DbType.String;
                prm.ParameterName = "@AppGroupName";
                prm.Value = strAppGroup;
                cmd.Parameters.Add(prm);
                // A missing pair leaves zero rows affected, which is not treated as an error.
                db.ExecuteNonQuery(cmd, transaction);
                blnResult = true;
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return blnResult;
        }

        /// <summary>
        /// Returns servers sorted by ServerName with their description and MaxLic, read outside any
        /// caller transaction.
        /// </summary>
        public DataSet GetServerNameList()
        {
            string strQuery = "SELECT ServerName,Description,MaxLic FROM tblServerNames ORDER BY ServerName";
            return ExcecuteDataSet(strQuery, "GetServerNameList");
        }

        /// <summary>
        /// Returns server groups sorted by ServerGroupName with description and MaxLic, the same
        /// three-column shape as the application group list.
        /// </summary>
        public DataSet GetServerGroupList()
        {
            string strQuery = "SELECT  ServerGroupName,Description,MaxLic FROM tblServerGroups ORDER BY ServerGroupName";
            return ExcecuteDataSet(strQuery, "GetServerGroupList");
        }

        public DataSet GetServerGroupJunctionList()
        {
            // Every server is returned. The LEFT JOIN gives one row per membership, and a server
            // in no group gets one row with a NULL ServerGroupName. For example, a server in two
            // groups appears twice.
            string strQuery = "SELECT tblServerNames.ServerName, tblServerGroupsJunction.ServerGroupName FROM tblServerNames LEFT JOIN tblServerGroupsJunction ON tblServerNames.ServerName = tblServerGroupsJunction.ServerName ORDER BY tblServerNames.ServerName";
            return ExcecuteDataSet(strQuery, "GetServerGroupJunctionList");
        }

        /// <summary>
        /// Servers with no group membership. The empty ServerGroupName keeps the result the same
        /// shape as the full list.
        /// </summary>
        public DataSet GetServerGroupJunctionListFiltered()
        {
            // The subquery matches by ServerName only, so a server with any membership at all is
            // left out. Its empty group column differs from the NULL the joined list gives.
            string strQuery = "SELECT ServerName,'' AS ServerGroupName FROM tblServerNames WHERE ServerName NOT IN (SELECT ServerName FROM tblServerGroupsJunction) ORDER BY ServerName";
            return ExcecuteDataSet(strQuery, "GetServerGroupJunctionList");
        }

        /// <summary>
        /// Adds or edits one server within the caller's transaction. Example: hidden 'S1', name
        /// 'S2', with 'S1' stored → the row is renamed to 'S2' with the new description and limit,
        /// and tblServerGroupsJunction rows under 'S1' move to 'S2'. Hidden 'S1' with no stored row
        /// inserts 'S2', and an empty hidden name inserts directly.
        /// </summary>
        public bool AddUpdateServerName(Database db, DbTransaction transaction, string strServerName, string strServerDesc, int MaxLic, string strServerNameHidden)
        {
            string strQuery = string.Empty;
            string strQuery1 = string.Empty;
            try
            {
                DbCommand cmd;
                DbParameter prm;

                // An empty hidden name inserts a new server. Otherwise the hidden name is the
                // server's name before the edit.
                if (strServerNameHidden != string.Empty)
                {
                    // The existence test uses the old name, so a rename is recognised by the name
                    // the row still carries.
                    strQuery = "SELECT Count(ServerName) FROM tblServerNames WHERE ServerName=@ServerNameHidden";
                    strQuery = SetLanguageToQuery(db, strQuery);
                    cmd = db.GetSqlStringCommand(strQuery);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.String;
                    prm.ParameterName = "@ServerNameHidden";
                    prm.Value = strServerNameHidden;
                    cmd.Parameters.Add(prm);
                    // The count sees uncommitted changes made earlier in the same transaction.
                    object objCount = db.ExecuteScalar(cmd, transaction);

                    // When the old server name is missing, the edit becomes an insert.
                    if ((objCount.Equals(DBNull.Value)) || (objCount.Equals(0)))
                    {
                        strQuery = "INSERT INTO tblServerNames (ServerName,Description,MaxLic) VALUES(@ServerName,@Description,@MaxLic)";
                    }
                    else
                    {
                        // The server name may change here, so the junction rows stored under the
                        // old name are renamed after it.
                        strQuery = "UPDATE  tblServerNames SET ServerName=@ServerName,Description=@Description,MaxLic=@MaxLic WHERE ServerName=@ServerNameHidden";
                        // The membership rename text is prefixed when it is built and is run later
                        // as it stands.
                        strQuery1 = SetLanguageToQuery(db, "UPDATE tblServerGroupsJunction SET ServerName=@ServerName WHERE ServerName=@ServerNameHidden");
                    }
                    // The prefix is applied once, to the chosen insert or update.
                    strQuery = SetLanguageToQuery(db, strQuery);
                    cmd = db.GetSqlStringCommand(strQuery);
                    prm = cmd.CreateParameter();
                    // Parameters are added in the order of the UPDATE placeholders: @ServerName,
                    // @Description, @MaxLic, @ServerNameHidden. The insert uses the first three.
                    prm.DbType = DbType.String;
                    prm.ParameterName = "@ServerName";
                    prm.Value = strServerName;
                    cmd.Parameters.Add(prm);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.String;
                    prm.ParameterName = "@Description";
                    prm.Value = strServerDesc;
                    cmd.Parameters.Add(prm);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.Int32;
                    prm.ParameterName = "@MaxLic";
                    prm.Value = MaxLic;
                    cmd.Parameters.Add(prm);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.String;
                    prm.ParameterName = "@ServerNameHidden";
                    prm.Value = strServerNameHidden;
                    cmd.Parameters.Add(prm);
                    // The server row is written before its memberships are renamed, and both
                    // changes share the caller's transaction.
                    db.ExecuteNonQuery(cmd, transaction);

                    // strQuery1 is non-empty only on the rename path, whose memberships follow the
                    // new name.
                    if (strQuery1 != string.Empty)
                    {
                        cmd = db.GetSqlStringCommand(strQuery1);
                        prm = cmd.CreateParameter();
                        prm.DbType = DbType.String;
                        prm.ParameterName = "@ServerName";
                        prm.Value = strServerName;
                        cmd.Parameters.Add(prm);
                        prm = cmd.CreateParameter();
                        prm.DbType = DbType.String;
                        prm.ParameterName = "@ServerNameHidden";
                        prm.Value = strServerNameHidden;
                        cmd.Parameters.Add(prm);
                        db.ExecuteNonQuery(cmd, transaction);
                    }
                }
                else
                {
                    // No existence check is made on this path. A duplicate name is accepted or
                    // rejected by the table itself, and a rejection throws out of the method.
                    strQuery = "INSERT INTO tblServerNames (ServerName,Description,MaxLic) VALUES(@ServerName,@Description,@MaxLic)";
                    strQuery = SetLanguageToQuery(db, strQuery);
                    cmd = db.GetSqlStringCommand(strQuery);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.String;
                    prm.ParameterName = "@ServerName";
                    prm.Value = strServerName;
                    cmd.Parameters.Add(prm);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.String;
                    prm.ParameterName = "@Description";
                    prm.Value = strServerDesc;
                    cmd.Parameters.Add(prm);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.Int32;
                    prm.ParameterName = "@MaxLic";
                    prm.Value = MaxLic;
                    cmd.Parameters.Add(prm);
                    db.ExecuteNonQuery(cmd, transaction);
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return true;
        }

        /// <summary>
        /// Adds or edits one server group. A rename runs three statements in order, all in the
        /// caller's transaction: the tblServerGroups row, then wildcard rules of type 'Server',
        /// then tblServerGroupsJunction rows. An empty hidden name, or a hidden name with no stored
        /// row, inserts the group instead.
        /// </summary>
        public bool AddUpdateServerGroupName(Database db, DbTransaction transaction, string strServerGroup, string strServerGroupDesc, int MaxLic, string strServerGroupHidden)
        {
            string strQuery = string.Empty;
            string strQuery1 = string.Empty;
            try
            {
                DbCommand cmd;
                DbParameter prm;

                // A non-empty hidden value is the server group's name before the edit and
                // identifies the row to update.
                if (strServerGroupHidden != string.Empty)
                {
                    // Counting by the old name tells whether the edit can update an existing row.
                    strQuery = "SELECT Count(ServerGroupName) FROM tblServerGroups WHERE ServerGroupName=@ServerGroupNameHidden";
                    strQuery = SetLanguageToQuery(db, strQuery);
                    cmd = db.GetSqlStringCommand(strQuery);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.String;
                    prm.ParameterName = "@ServerGroupNameHidden";
                    prm.Value = strServerGroupHidden;
                    cmd.Parameters.Add(prm);
                    // The count is read inside the caller's transaction, so earlier uncommitted
                    // changes in it are included.
                    object objCount = db.ExecuteScalar(cmd, transaction);

                    // When the old server group is gone, the edit becomes an insert, and no
                    // wildcard or junction renames run.
                    if ((objCount.Equals(DBNull.Value)) || (objCount.Equals(0)))
                    {
                        strQuery = "INSERT INTO tblServerGroups (ServerGroupName,Description,MaxLic) VALUES(@ServerGroupName,@Description,@MaxLic)";
                    }
                    else
                    {
                        strQuery = "UPDATE  tblServerGroups SET ServerGroupName=@ServerGroupName,Description=@Description,MaxLic=@MaxLic WHERE ServerGroupName=@ServerGroupNameHidden";
                        // Server group renames move wildcard rules of ItemType 'Server' only.
                        // Rules of other types that share the group name stay as they are.
                        strQuery1 = "UPDATE tblWildcard SET ItemGroup=@ServerGroupName WHERE ItemGroup=@ServerGroupNameHidden AND ItemType='Server'";
                        strQuery1 = SetLanguageToQuery(db, strQuery1);
                    }
                    // One prefix for whichever of the insert or update was chosen.
                    strQuery = SetLanguageToQuery(db, strQuery);
                    cmd = db.GetSqlStringCommand(strQuery);
                    // The UPDATE placeholders run @ServerGroupName, @Description, @MaxLic,
                    // @ServerGroupNameHidden, and the parameters are added in that order. The
                    // insert ignores the last one.
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.String;
                    prm.ParameterName = "@ServerGroupName";
                    prm.Value = strServerGroup;
                    cmd.Parameters.Add(prm);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.String;
                    prm.ParameterName = "@Description";
                    prm.Value = strServerGroupDesc;
                    cmd.Parameters.Add(prm);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.Int32;
                    prm.ParameterName = "@MaxLic";
                    prm.Value = MaxLic;
                    cmd.Parameters.Add(prm);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.String;
                    prm.ParameterName = "@ServerGroupNameHidden";
                    prm.Value = strServerGroupHidden;
                    cmd.Parameters.Add(prm);
                    db.ExecuteNonQuery(cmd, transaction);

                    if (strQuery1 != string.Empty)
                    {
                        // The wildcard text was prefixed when it was built, so the command uses it
                        // directly.
                        cmd = db.GetSqlStringCommand(strQuery1);
                        prm = cmd.CreateParameter();
                        prm.DbType = DbType.String;
                        prm.ParameterName = "@ServerGroupName";
                        prm.Value = strServerGroup;
                        cmd.Parameters.Add(prm);
                        prm = cmd.CreateParameter();
                        prm.DbType = DbType.String;
                        prm.ParameterName = "@ServerGroupNameHidden";
                        prm.Value = strServerGroupHidden;
                        cmd.Parameters.Add(prm);
                        db.ExecuteNonQuery(cmd, transaction);

                        // Server memberships are keyed by group name, so the junction rows are
                        // renamed together with the group.
                        strQuery1 = " UPDATE tblServerGroupsJunction SET ServerGroupName=@ServerGroupName WHERE ServerGroupName=@ServerGroupNameHidden ";
                        // The WHERE clause has no ServerName condition, so every server's
                        // membership in the old group is renamed.
                        strQuery1 = SetLanguageToQuery(db, strQuery1);
                        cmd = db.GetSqlStringCommand(strQuery1);
                        prm = cmd.CreateParameter();
                        prm.DbType = DbType.String;
                        prm.ParameterName = "@ServerGroupName";
                        prm.Value = strServerGroup;
                        cmd.Parameters.Add(prm);
                        prm = cmd.CreateParameter();
                        prm.DbType = DbType.String;
                        prm.ParameterName = "@ServerGroupNameHidden";
                        prm.Value = strServerGroupHidden;
                        cmd.Parameters.Add(prm);
                        db.ExecuteNonQuery(cmd, transaction);
                    }

                }
                else
                {
                    // A new server group is inserted with no check for an existing row of that
                    // name.
                    strQuery = "INSERT INTO tblServerGroups (ServerGroupName,Description,MaxLic) VALUES(@ServerGroupName,@Description,@MaxLic)";
                    strQuery = SetLanguageToQuery(db, strQuery);
                    cmd = db.GetSqlStringCommand(strQuery);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.String;
                    prm.ParameterName = "@ServerGroupName";
                    prm.Value = strServerGroup;
                    cmd.Parameters.Add(prm);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.String;
                    prm.ParameterName = "@Description";
                    prm.Value = strServerGroupDesc;
                    cmd.Parameters.Add(prm);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.Int32;
                    prm.ParameterName = "@MaxLic";
                    prm.Value = MaxLic;
                    cmd.Parameters.Add(prm);
                    db.ExecuteNonQuery(cmd, transaction);
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return true;
        }

        /// <summary>
        /// Applies one membership edit for a server from its new and old group names. Worked cases:
        /// ('S','G2','G1') moves S from G1 to G2 unless S is already in G2; ('S','None','G1')
        /// deletes S's G1 row; ('S','G2','') adds S to G2 if missing; ('S','None','') stores
        /// nothing.
        /// </summary>
        public bool AddUpdateServerGroupsJunction(Database db, DbTransaction transaction, string strServerName, string strServerGroupName, string strServerGroupNameHidden)
        {
            string strQuery = string.Empty;
            // "None" from the group choice is treated as no group.
            if (strServerGroupName == "None")
            {
                // From here, an empty strServerGroupName alone means "no new group".
                strServerGroupName = string.Empty;
            }

            try
            {
                DbCommand cmd;
                DbParameter prm;

                // Same four cases as the application junction: move, remove, add or nothing.
                if (strServerGroupName != string.Empty && strServerGroupNameHidden != string.Empty)
                {
                    // Checks whether the server already holds the target group before moving it.
                    strQuery = "SELECT Count(ServerName) FROM tblServerGroupsJunction WHERE ServerName=@ServerName AND ServerGroupName=@ServerGroupName";
                    strQuery = SetLanguageToQuery(db, strQuery);
                    cmd = db.GetSqlStringCommand(strQuery);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.String;
                    prm.ParameterName = "@ServerName";
                    prm.Value = strServerName;
                    cmd.Parameters.Add(prm);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.String;
                    prm.ParameterName = "@ServerGroupName";
                    prm.Value = strServerGroupName;
                    cmd.Parameters.Add(prm);
                    object objCount = db.ExecuteScalar(cmd, transaction);

                    // If the server already has the new group, the method returns with the old
                    // membership row left in place.
                    if ((objCount.Equals(DBNull.Value)) || (!objCount.Equals(0)))
                    {
                        return true;
                    }
                    // Only the server's row under the old group is rewritten, and ServerName is
                    // set to its own value, so only the group changes. With no row under the old
                    // group, nothing is updated and nothing is added.
                    strQuery = "UPDATE  tblServerGroupsJunction SET ServerName=@ServerName,ServerGroupName=@ServerGroupName WHERE ServerName=@ServerName AND ServerGroupName=@ServerGroupNameHidden";

                    strQuery = SetLanguageToQuery(db, strQuery);
                    cmd = db.GetSqlStringCommand(strQuery);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.String;
                    prm.ParameterName = "@ServerName";
                    prm.Value = strServerName;
                    cmd.Parameters.Add(prm);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.String;
                    prm.ParameterName = "@ServerGroupName";
                    prm.Value = strServerGroupName;
                    cmd.Parameters.Add(prm);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.String;
                    prm.ParameterName = "@ServerGroupNameHidden";
                    prm.Value = strServerGroupNameHidden;
                    cmd.Parameters.Add(prm);
                    // The number of changed rows is not checked, and the method returns true
                    // either way.
                    db.ExecuteNonQuery(cmd, transaction);
                }
                else if (strServerGroupName == string.Empty && strServerGroupNameHidden != string.Empty)
                {
                    // Clearing the group removes only the server's row for its old group. Other
                    // memberships stay, and a missing pair deletes nothing.
                    strQuery = "DELETE FROM tblServerGroupsJunction WHERE ServerName=@ServerName AND ServerGroupName=@ServerGroupNameHidden";
                    strQuery = SetLanguageToQuery(db, strQuery);
                    cmd = db.GetSqlStringCommand(strQuery);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.String;
                    prm.ParameterName = "@ServerName";
                    prm.Value = strServerName;
                    cmd.Parameters.Add(prm);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.String;
                    prm.ParameterName = "@ServerGroupNameHidden";
                    prm.Value = strServerGroupNameHidden;
                    cmd.Parameters.Add(prm);
                    db.ExecuteNonQuery(cmd, transaction);
                }
                    else if (strServerGroupName != string.Empty && strServerGroupNameHidden == string.Empty)
                {
                    // With no old group, the pair is counted first, so adding it twice does not
                    // create a second row.
                    strQuery = "SELECT Count(ServerName) FROM tblServerGroupsJunction WHERE ServerName=@ServerName AND ServerGroupName=@ServerGroupName";
                    strQuery = SetLanguageToQuery(db, strQuery);
                    cmd = db.GetSqlStringCommand(strQuery);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.String;
                    prm.ParameterName = "@ServerName";
                    prm.Value = strServerName;
                    cmd.Parameters.Add(prm);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.String;
                    prm.ParameterName = "@ServerGroupName";
                    prm.Value = strServerGroupName;
                    cmd.Parameters.Add(prm);
                    object objCount = db.ExecuteScalar(cmd, transaction);

                    // Zero or DBNull inserts, and any other count takes the same-value update.
                    if ((objCount.Equals(DBNull.Value)) || (objCount.Equals(0)))
                    {
                        strQuery = "INSERT INTO tblServerGroupsJunction (ServerName,ServerGroupName) VALUES(@ServerName,@ServerGroupName)";
                    }
                    else
                    {
                        // Reached only when the pair exists. It writes the same values back.
                        strQuery = "UPDATE  tblServerGroupsJunction SET ServerName=@ServerName,ServerGroupName=@ServerGroupName WHERE ServerName=@ServerName AND ServerGroupName=@ServerGroupName";
                    }
                    // The chosen text gets one prefix. Both candidate texts use only @ServerName
                    // and @ServerGroupName.
                    strQuery = SetLanguageToQuery(db, strQuery);
                    cmd = db.GetSqlStringCommand(strQuery);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.String;
                    prm.ParameterName = "@ServerName";
                    prm.Value = strServerName;
                    cmd.Parameters.Add(prm);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.String;
                    prm.ParameterName = "@ServerGroupName";
                    prm.Value = strServerGroupName;
                    cmd.Parameters.Add(prm);
                    db.ExecuteNonQuery(cmd, transaction);
                }
                else if (strServerGroupName == string.Empty && strServerGroupNameHidden == string.Empty)
                {
                    // Neither an old nor a new group was given, so nothing is written.
                    return true;
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return true;
        }

        /// <summary>
        /// This deletes a server and its group memberships in the caller's transaction.
        /// </summary>
        public bool DeleteServerName(Database db, DbTransaction transaction, string strServerName)
        {
            // Set to true only after the server row and its memberships are both deleted.
            bool blnResult = false;
            DbCommand cmd;
            string strQuery = "DELETE  FROM tblServerNames WHERE ServerName=@ServerName";
            strQuery = SetLanguageToQuery(db, strQuery);
            try
            {
                cmd = db.GetSqlStringCommand(strQuery);
                DbParameter prm = cmd.CreateParameter();
                prm.DbType = DbType.String;
                prm.ParameterName = "@ServerName";
                prm.Value = strServerName;
                cmd.Parameters.Add(prm);
                db.ExecuteNonQuery(cmd, transaction);
                // Memberships are removed by ServerName after the server row, in the same
                // transaction, so a server deleted here leaves no junction rows under its name.
                strQuery = "DELETE FROM tblServerGroupsJunction WHERE ServerName=@ServerName";
                strQuery = SetLanguageToQuery(db, strQuery);
                cmd = db.GetSqlStringCommand(strQuery);
                prm = cmd.CreateParameter();
                prm.DbType = DbType.String;
                prm.ParameterName = "@ServerName";
                prm.Value = strServerName;
                cmd.Parameters.Add(prm);
                db.ExecuteNonQuery(cmd, transaction);
                blnResult = true;
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return blnResult;
        }

        /// <summary>
        /// This deletes a server group and its memberships. Wildcard rules keep their group name.
        /// </summary>
        public bool DeleteServerGroup(Database db, DbTransaction transaction, string strServerGroup)
        {
            bool blnResult = false;
            DbCommand cmd;
            // The group row is deleted first, then its memberships by the same name.
            string strQuery = "DELETE  FROM tblServerGroups WHERE ServerGroupName=@ServerGroupName";
            strQuery = SetLanguageToQuery(db, strQuery);
            try
            {
                cmd = db.GetSqlStringCommand(strQuery);
                DbParameter prm = cmd.CreateParameter();
                prm.DbType = DbType.String;
                prm.ParameterName = "@ServerGroupName";
                prm.Value = strServerGroup;
                cmd.Parameters.Add(prm);
                db.ExecuteNonQuery(cmd, transaction);
                // Every server's membership in this group is deleted, because the WHERE clause has
                // no ServerName condition.
                strQuery = "DELETE FROM tblServerGroupsJunction WHERE ServerGroupName=@ServerGroupName";
                strQuery = SetLanguageToQuery(db, strQuery);
                cmd = db.GetSqlStringCommand(strQuery);
                prm = cmd.CreateParameter();
                prm.DbType = DbType.String;
                prm.ParameterName = "@ServerGroupName";
                prm.Value = strServerGroup;
                cmd.Parameters.Add(prm);
                db.ExecuteNonQuery(cmd, transaction);
                blnResult = true;
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return blnResult;
        }

        /// <summary>
        /// This removes a single server-to-group pair.
        /// </summary>
        public bool DeleteServerGroupsJunction(Database db, DbTransaction transaction, string strServerName, string strServerGroup)
        {
            bool blnResult = false;
            DbCommand cmd;
            // Both columns must match. "None" is not translated here, so it is compared as an
            // ordinary group name.
            string strQuery = "DELETE FROM tblServerGroupsJunction WHERE ServerName=@ServerName AND ServerGroupName=@ServerGroupName";
            strQuery = SetLanguageToQuery(db, strQuery);
            try
            {
                cmd = db.GetSqlStringCommand(strQuery);
                DbParameter prm = cmd.CreateParameter();
                prm.DbType = DbType.String;
                prm.ParameterName = "@ServerName";
                prm.Value = strServerName;
                cmd.Parameters.Add(prm);
                prm = cmd.CreateParameter();
                prm.DbType = DbType.String;
                prm.ParameterName = "@ServerGroupName";
                prm.Value = strServerGroup;
                cmd.Parameters.Add(prm);
                // A missing pair affects zero rows and is not an error.
                db.ExecuteNonQuery(cmd, transaction);
                blnResult = true;
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return blnResult;
        }

        public DataSet GetUserList()
        {
            // Users carry three free-text description columns. Unlike the group lists, no MaxLic
            // column is read.
            string strQuery = "SELECT UserName,UserDescription1,UserDescription2,UserDescription3 FROM tblUserDetails ORDER BY UserName";
            return ExcecuteDataSet(strQuery, "GetUserList");
        }

        public DataSet GetUserGroupList()
        {
            // Returns user groups sorted by GroupName with GroupDescription and MaxLic. GroupId is
            // not part of the result, although memberships refer to groups by it.
            string strQuery = "SELECT GroupName,GroupDescription,MaxLic FROM tblGroups ORDER BY GroupName";
            return ExcecuteDataSet(strQuery, "GetDataAppNameDesc");
        }

        /// <summary>
        /// Users with their groups. Two LEFT JOINs keep users without any membership, with a NULL
        /// GroupName.
        /// </summary>
        public DataSet GetUserNameGroupList()
        {
            // The second join turns the junction's GroupId back into a name, because
            // tblUserNameGroup stores ids. A user in two groups appears on two rows, kept together
            // by the ORDER BY.
            string strQuery = "SELECT tblUserDetails.UserName, tblGroups.GroupName FROM (tblUserDetails LEFT JOIN tblUserNameGroup ON tblUserDetails.UserName = tblUserNameGroup.UserName) LEFT JOIN tblGroups ON tblUserNameGroup.GroupId =  tblGroups.GroupId ORDER BY tblUserDetails.UserName";
            return ExcecuteDataSet(strQuery, "GetUserNameGroupList");
        }

        /// <summary>
        /// Users not in any group, with an empty group column so the shape matches the joined list.
        /// </summary>
        public DataSet GetUserNameGroupListFiltered()
        {
            // The subquery matches by UserName only, so a user with any membership at all is
            // excluded.
            string strQuery = "SELECT UserName,'' AS GroupName FROM tblUserDetails WHERE UserName NOT IN (SELECT UserName FROM tblUserNameGroup) ORDER BY UserName";
            return ExcecuteDataSet(strQuery, "GetUserNameGroupList");
        }

        /// <summary>
        /// Adds or edits one user in the caller's transaction. Example: hidden 'u1', name 'u2',
        /// with 'u1' stored → the tblUserDetails row is renamed to 'u2' with the three new
        /// descriptions, then tblUserNameGroup rows under 'u1' move to 'u2'. A hidden name with no
        /// stored row inserts, and an empty one inserts directly.
        /// </summary>
        public bool AddUpdateUserName(Database db, DbTransaction transaction, string strUserName, string strUserDescription1, string strUserDescription2, string strUserDescription3, string strUserNameHidden)
        {
            string strQuery = string.Empty;
            string strQuery1 = string.Empty;
            try
            {
                DbCommand cmd;
                DbParameter prm;

                // An empty hidden name inserts a new user. Otherwise the hidden name is the old
                // user name used to find the row.
                if (strUserNameHidden != string.Empty)
                {
                    // The old user name decides the path. Whether the new name already exists is
                    // not checked.
                    strQuery = "SELECT Count(UserName) FROM tblUserDetails WHERE UserName=@UserNameHidden";
                    strQuery = SetLanguageToQuery(db, strQuery);
                    cmd = db.GetSqlStringCommand(strQuery);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.String;
                    prm.ParameterName = "@UserNameHidden";
                    prm.Value = strUserNameHidden;
                    cmd.Parameters.Add(prm);
                    // The count is read in the caller's transaction, so uncommitted changes made
                    // earlier in it are visible.
                    object objCount = db.ExecuteScalar(cmd, transaction);

                    // When the old user name is missing, the values are inserted instead.
                    if ((objCount.Equals(DBNull.Value)) || (objCount.Equals(0)))
                    {
                        strQuery = "INSERT INTO tblUserDetails (UserName,UserDescription1,UserDescription2,UserDescription3) VALUES(@UserName,@UserDescription1,@UserDescription2,@UserDescription3)";
                    }
                    else
                    {
                        // The user name can change here, so the rows of tblUserNameGroup under the
                        // old name are renamed after it.
                        strQuery = "UPDATE  tblUserDetails SET UserName=@UserName,UserDescription1=@UserDescription1,UserDescription2=@UserDescription2,UserDescription3=@UserDescription3 WHERE UserName=@UserNameHidden";
                        // Prefixed when built and run later without another prefix.
                        strQuery1 = SetLanguageToQuery(db, "UPDATE tblUserNameGroup SET UserName=@UserName WHERE UserName=@UserNameHidden");
                    }
                    // One prefix for the chosen insert or update.
                    strQuery = SetLanguageToQuery(db, strQuery);
                    cmd = db.GetSqlStringCommand(strQuery);
                    // Parameters follow the UPDATE placeholders in order: @UserName,
                    // @UserDescription1 to @UserDescription3, then @UserNameHidden. The insert
                    // uses the first four.
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.String;
                    prm.ParameterName = "@UserName";
                    prm.Value = strUserName;
                    cmd.Parameters.Add(prm);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.String;
                    prm.ParameterName = "@UserDescription1";
                    prm.Value = strUserDescription1;
                    cmd.Parameters.Add(prm);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.String;
                    prm.ParameterName = "@UserDescription2";
                    prm.Value = strUserDescription2;
                    cmd.Parameters.Add(prm);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.String;
                    prm.ParameterName = "@UserDescription3";
                    prm.Value = strUserDescription3;
                    cmd.Parameters.Add(prm);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.String;
                    prm.ParameterName = "@UserNameHidden";
                    prm.Value = strUserNameHidden;
                    cmd.Parameters.Add(prm);
                    // The user row is updated before its memberships are renamed, and both run in
                    // the caller's transaction.
                    db.ExecuteNonQuery(cmd, transaction);

                    // strQuery1 is non-empty only on the rename path, whose memberships follow the
                    // new name.
                    if (strQuery1 != string.Empty)
                    {
                        cmd = db.GetSqlStringCommand(strQuery1);
                        prm = cmd.CreateParameter();
                        prm.DbType = DbType.String;
                        prm.ParameterName = "@UserName";
                        prm.Value = strUserName;
                        cmd.Parameters.Add(prm);
                        prm = cmd.CreateParameter();
                        prm.DbType = DbType.String;
                        prm.ParameterName = "@UserNameHidden";
                        prm.Value = strUserNameHidden;
                        cmd.Parameters.Add(prm);
                        db.ExecuteNonQuery(cmd, transaction);
                    }
                }
                else
                {
                    // A new user is inserted without checking for an existing row of the same
                    // name. A constraint failure throws to the caller.
                    strQuery = "INSERT INTO tblUserDetails (UserName,UserDescription1,UserDescription2,UserDescription3) VALUES(@UserName,@UserDescription1,@UserDescription2,@UserDescription3)";
                    strQuery = SetLanguageToQuery(db, strQuery);
                    cmd = db.GetSqlStringCommand(strQuery);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.String;
                    prm.ParameterName = "@UserName";
                    prm.Value = strUserName;
                    cmd.Parameters.Add(prm);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.String;
                    prm.ParameterName = "@UserDescription1";
                    prm.Value = strUserDescription1;
                    cmd.Parameters.Add(prm);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.String;
                    prm.ParameterName = "@UserDescription2";
                    prm.Value = strUserDescription2;
                    cmd.Parameters.Add(prm);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.String;
                    prm.ParameterName = "@UserDescription3";
                    prm.Value = strUserDescription3;
                    cmd.Parameters.Add(prm);
                    db.ExecuteNonQuery(cmd, transaction);
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return true;
        }

        /// <summary>
        /// Adds or edits one user group. A rename updates tblGroups and then the 'User' wildcard
        /// rules that name the old group. With an empty hidden name or no stored row, the group is
        /// inserted instead. The insert lists only GroupName, GroupDescription and MaxLic, so
        /// GroupId is not set here.
        /// </summary>
        public bool AddUpdateUserGroupName(Database db, DbTransaction transaction, string strUserGroup, string strUserGroupDesc, int intMaxLic, string strUserGroupHidden)
        {
            string strQuery = string.Empty;
            string strQuery1 = string.Empty;
            try
            {
                DbCommand cmd;
                DbParameter prm;

                // A non-empty hidden value is the user group's old name.
                if (strUserGroupHidden != string.Empty)
                {
                    // The old group name is counted to choose between update and insert.
                    strQuery = "SELECT Count(GroupName) FROM tblGroups WHERE GroupName=@GroupNameHidden";
                    strQuery = SetLanguageToQuery(db, strQuery);
                    cmd = db.GetSqlStringCommand(strQuery);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.String;
                    prm.ParameterName = "@GroupNameHidden";
                    prm.Value = strUserGroupHidden;
                    cmd.Parameters.Add(prm);
                    // Counted inside the caller's transaction.
                    object objCount = db.ExecuteScalar(cmd, transaction);

                    // When the old group is missing, the edit becomes an insert and the wildcard
                    // rename is skipped.
                    if ((objCount.Equals(DBNull.Value)) || (objCount.Equals(0)))
                    {
                        strQuery = "INSERT INTO tblGroups (GroupName,GroupDescription,MaxLic) VALUES(@GroupName,@GroupDescription,@MaxLic)";
                    }
                    else
                    {
                        strQuery = "UPDATE  tblGroups SET GroupName=@GroupName,GroupDescription=@GroupDescription,MaxLic=@MaxLic WHERE GroupName=@GroupNameHidden";
                        // User group wildcard rules use ItemType 'User'. There is no junction
                        // rename here, because user memberships refer to the group by GroupId,
                        // which does not change on a rename.
                        strQuery1 = "UPDATE tblWildcard SET ItemGroup=@GroupName WHERE ItemGroup=@GroupNameHidden AND ItemType='User'";
                        strQuery1 = SetLanguageToQuery(db, strQuery1);
                    }
                    // One prefix for the chosen text.
                    strQuery = SetLanguageToQuery(db, strQuery);
                    cmd = db.GetSqlStringCommand(strQuery);
                    // Parameters are added as @GroupName, @GroupDescription, @MaxLic,
                    // @GroupNameHidden, the order of the UPDATE placeholders. The insert uses the
                    // first three.
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.String;
                    prm.ParameterName = "@GroupName";
                    prm.Value = strUserGroup;
                    cmd.Parameters.Add(prm);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.String;
                    prm.ParameterName = "@GroupDescription";
                    prm.Value = strUserGroupDesc;
                    cmd.Parameters.Add(prm);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.Int32;
                    prm.ParameterName = "@MaxLic";
                    prm.Value = intMaxLic;
                    cmd.Parameters.Add(prm);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.String;
                    prm.ParameterName = "@GroupNameHidden";
                    prm.Value = strUserGroupHidden;
                    cmd.Parameters.Add(prm);
                    db.ExecuteNonQuery(cmd, transaction);

                    // Only the wildcard rename follows the group update. strQuery1 is empty after
                    // an insert, so then nothing follows.
                    if (strQuery1 != string.Empty)
                    {
                        cmd = db.GetSqlStringCommand(strQuery1);
                        prm = cmd.CreateParameter();
                        prm.DbType = DbType.String;
                        prm.ParameterName = "@GroupName";
                        prm.Value = strUserGroup;
                        cmd.Parameters.Add(prm);
                        prm = cmd.CreateParameter();
                        prm.DbType = DbType.String;
                        prm.ParameterName = "@GroupNameHidden";
                        prm.Value = strUserGroupHidden;
                        cmd.Parameters.Add(prm);
                        db.ExecuteNonQuery(cmd, transaction);
                    }

                }
                else
                {
                    // A new group is inserted without a name check, and its GroupId is not given
                    // by this statement.
                    strQuery = "INSERT INTO tblGroups (GroupName,GroupDescription,MaxLic) VALUES(@GroupName,@GroupDescription,@MaxLic)";
                    strQuery = SetLanguageToQuery(db, strQuery);
                    cmd = db.GetSqlStringCommand(strQuery);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.String;
                    prm.ParameterName = "@GroupName";
                    prm.Value = strUserGroup;
                    cmd.Parameters.Add(prm);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.String;
                    prm.ParameterName = "@GroupDescription";
                    prm.Value = strUserGroupDesc;
                    cmd.Parameters.Add(prm);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.Int32;
                    prm.ParameterName = "@MaxLic";
                    prm.Value = intMaxLic;
                    cmd.Parameters.Add(prm);
                    db.ExecuteNonQuery(cmd, transaction);
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return true;
        }

        /// <summary>
        /// Applies one membership edit for a user, with groups given by name and stored by GroupId.
        /// Example: new 'G2' with id 7 and old 'G1' with id 3 → the user's row with GroupId 3 is
        /// changed to 7, unless the user already has a row with 7, and then nothing is written. New
        /// 'None' with old 'G1' deletes the id-3 row. New 'G2' with an empty old name adds the id-7
        /// row if missing.
        /// </summary>
        public bool AddUpdateUserNameGroupJunction(Database db, DbTransaction transaction, string strUserName, string strGroupName, string strGroupNameHidden)
        {
            string strQuery = string.Empty;
            // Both ids start at 0, the value the branches below read as "no group".
            int intGroupId = 0;
            int intGroupIdHidden = 0;
            DbCommand cmd;
            DbParameter prm;

            // "None" leaves the new group id at 0, which means no group.
            if (strGroupName != "None")
            {
                // The id lookups run before the try block. An exception from them reaches the
                // caller directly, with the same effect as the catch, which only passes it on.
                strQuery = "SELECT GroupId FROM tblGroups WHERE GroupName=@GroupName";
                cmd = db.GetSqlStringCommand(strQuery);
                prm = cmd.CreateParameter();
                prm.DbType = DbType.String;
                prm.ParameterName = "@GroupName";
                prm.Value = strGroupName;
                cmd.Parameters.Add(prm);
                // ExecuteScalar returns the first column of the first row, so if two groups shared
                // the name, only one id would be used.
                intGroupId = Convert.ToInt32(db.ExecuteScalar(cmd, transaction));
            }
            // An empty hidden name leaves the old group id at 0, which means there was no previous
            // group.
            if (strGroupNameHidden != string.Empty)
            {
                // The old group name is looked up with the same text, bound to the same @GroupName
                // parameter name.
                strQuery = "SELECT GroupId FROM tblGroups WHERE GroupName=@GroupName";
                cmd = db.GetSqlStringCommand(strQuery);
                prm = cmd.CreateParameter();
                prm.DbType = DbType.String;
                prm.ParameterName = "@GroupName";
                prm.Value = strGroupNameHidden;
                cmd.Parameters.Add(prm);
                // If the old group has since been deleted, this id is 0 and the edit is handled as
                // an add.
                intGroupIdHidden = Convert.ToInt32(db.ExecuteScalar(cmd, transaction));
            }
            try
            {
                // The membership change is worked out from group ids, not names. A missing group
                // gives id 0 because Convert.ToInt32(null) is 0, so an unknown name or "None"
                // counts as no group. When both ids are equal and non-zero, no branch below
                // matches and nothing is written.
                if (intGroupId != 0 && intGroupIdHidden != 0 && intGroupId != intGroupIdHidden)
                {
                    // Counts the user's row for the new group id.
                    strQuery = "SELECT Count(UserName) FROM tblUserNameGroup WHERE UserName=@UserName AND GroupId=@GroupId";
                    strQuery = SetLanguageToQuery(db, strQuery);
                    cmd = db.GetSqlStringCommand(strQuery);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.String;
                    prm.ParameterName = "@UserName";
                    prm.Value = strUserName;
                    cmd.Parameters.Add(prm);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.String;
                    prm.ParameterName = "@GroupId";
                    prm.Value = intGroupId;
                    cmd.Parameters.Add(prm);
                    object objCount = db.ExecuteScalar(cmd, transaction);

                    // If the user already belongs to the new group, the method returns before the
                    // update. The old membership under GroupIdHidden is then left untouched, so
                    // the user keeps both rows.
                    if ((objCount.Equals(DBNull.Value)) || (!objCount.Equals(0)))
                    {
                        return true;
                    }
                    // Only the row under the old id changes, and UserName is set to its own value.
                    // With no row under the old id, zero rows change and nothing is added.
                    strQuery = "UPDATE  tblUserNameGroup SET UserName=@UserName,GroupId=@GroupId WHERE UserName=@UserName AND GroupId=@GroupIdHidden";
                    strQuery = SetLanguageToQuery(db, strQuery);
                    cmd = db.GetSqlStringCommand(strQuery);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.String;
                    prm.ParameterName = "@UserName";
                    prm.Value = strUserName;
                    cmd.Parameters.Add(prm);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.String;
                    prm.ParameterName = "@GroupId";
                    prm.Value = intGroupId;
                    cmd.Parameters.Add(prm);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.String;
                    prm.ParameterName = "@GroupIdHidden";
                    prm.Value = intGroupIdHidden;
                    cmd.Parameters.Add(prm);
                    // The number of changed rows is not checked.
                    db.ExecuteNonQuery(cmd, transaction);
                }
                else if (intGroupId == 0 && intGroupIdHidden != 0)
                {
                    // Clearing the group removes only the membership under the old group id.
                    strQuery = "DELETE FROM tblUserNameGroup WHERE UserName=@UserName AND GroupId=@GroupIdHidden";
                    strQuery = SetLanguageToQuery(db, strQuery);
                    cmd = db.GetSqlStringCommand(strQuery);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.String;
                    prm.ParameterName = "@UserName";
                    prm.Value = strUserName;
                    cmd.Parameters.Add(prm);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.String;
                    prm.ParameterName = "@GroupIdHidden";
                    prm.Value = intGroupIdHidden;
                    cmd.Parameters.Add(prm);
                    db.ExecuteNonQuery(cmd, transaction);
                }
                else if (intGroupId != 0 && intGroupIdHidden == 0)
                {
                    // With no old group, the pair is counted first, so it is stored only once.
                    strQuery = "SELECT Count(UserName) FROM tblUserNameGroup WHERE UserName=@UserName AND GroupId=@GroupId";
                    strQuery = SetLanguageToQuery(db, strQuery);
                    cmd = db.GetSqlStringCommand(strQuery);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.String;
                    prm.ParameterName = "@UserName";
                    prm.Value = strUserName;
                    cmd.Parameters.Add(prm);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.String;
                    prm.ParameterName = "@GroupId";
                    prm.Value = intGroupId;
                    cmd.Parameters.Add(prm);
                    object objCount = db.ExecuteScalar(cmd, transaction);

                    // Zero or DBNull inserts, and any other count takes the same-value update.
                    if ((objCount.Equals(DBNull.Value)) || (objCount.Equals(0)))
                    {
                        // The membership row stores the user name and the numeric GroupId, not the
                        // group name.
                        strQuery = "INSERT INTO tblUserNameGroup (UserName,GroupId) VALUES(@UserName,@GroupId)";
                    }
                    else
                    {
                        // Reached only when the membership exists. It rewrites identical values.
                        strQuery = "UPDATE  tblUserNameGroup SET UserName=@UserName,GroupId=@GroupId WHERE UserName=@UserName AND GroupId=@GroupId";
                    }
                    // Both candidate texts use only @UserName and @GroupId.
                    strQuery = SetLanguageToQuery(db, strQuery);
                    cmd = db.GetSqlStringCommand(strQuery);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.String;
                    prm.ParameterName = "@UserName";
                    prm.Value = strUserName;
                    cmd.Parameters.Add(prm);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.String;
                    prm.ParameterName = "@GroupId";
                    prm.Value = intGroupId;
                    cmd.Parameters.Add(prm);
                    db.ExecuteNonQuery(cmd, transaction);
                }
                else if (intGroupId == 0 && intGroupIdHidden == 0)
                {
                    // There is neither an old nor a new group, so there is nothing to store.
                    return true;
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return true;
        }

        /// <summary>
        /// Removes a user and every tblUserNameGroup row for that name, in the caller's
        /// transaction. A missing user deletes nothing and the method still returns true.
        /// </summary>
        public bool DeleteUserName(Database db, DbTransaction transaction, string strUserName)
        {
            // Set to true only after both deletes have run.
            bool blnResult = false;
            DbCommand cmd;
            string strQuery = "DELETE FROM tblUserDetails WHERE UserName=@UserName";
            strQuery = SetLanguageToQuery(db, strQuery);
            try
            {
                cmd = db.GetSqlStringCommand(strQuery);
                DbParameter prm = cmd.CreateParameter();
                prm.DbType = DbType.String;
                prm.ParameterName = "@UserName";
                prm.Value = strUserName;
                cmd.Parameters.Add(prm);
                // The user row goes first, and the membership delete below matches on the same
                // name.
                db.ExecuteNonQuery(cmd, transaction);
                // The user's group memberships go as well, so no membership outlives the user.
                strQuery = "DELETE FROM tblUserNameGroup WHERE UserName=@UserName";
                strQuery = SetLanguageToQuery(db, strQuery);
                cmd = db.GetSqlStringCommand(strQuery);
                prm = cmd.CreateParameter();
                prm.DbType = DbType.String;
                prm.ParameterName = "@UserName";
                prm.Value = strUserName;
                cmd.Parameters.Add(prm);
                db.ExecuteNonQuery(cmd, transaction);
                blnResult = true;
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return blnResult;
        }

        /// <summary>
        /// Removes a user group and its memberships. 'User' wildcard rules that name the group are
        /// not changed. Example: group 'G' with id 5 → the GroupId 5 rows of tblUserNameGroup are
        /// deleted, then the tblGroups row named 'G'.
        /// </summary>
        public bool DeleteUserGroupName(Database db, DbTransaction transaction, string strUserGroupName)
        {
            bool blnResult = false;
            DbCommand cmd;
            string strQuery = "SELECT GroupId FROM tblGroups WHERE GroupName=@GroupName";
            strQuery = SetLanguageToQuery(db, strQuery);
            // Membership rows are deleted by GroupId, and that id can only be looked up while the
            // group row still exists. The lookup and the membership delete therefore come before
            // the group is deleted.
            string strQuery1 = "DELETE FROM tblUserNameGroup WHERE GroupId=@GroupId";
            // Both texts are built and prefixed before the try, so the lookup and both deletes
            // carry the language prefix.
            strQuery1 = SetLanguageToQuery(db, strQuery1);
            try
            {
                cmd = db.GetSqlStringCommand(strQuery);
                DbParameter prm = cmd.CreateParameter();
                prm.DbType = DbType.String;
                prm.ParameterName = "@GroupName";
                prm.Value = strUserGroupName;
                cmd.Parameters.Add(prm);
                // With no matching group, the id is 0. The membership delete then removes nothing,
                // and the group delete after it also finds nothing.
                int intGroupId = Convert.ToInt32(db.ExecuteScalar(cmd, transaction));
                cmd = db.GetSqlStringCommand(strQuery1);
                prm = cmd.CreateParameter();
                prm.DbType = DbType.String;
                prm.ParameterName = "@GroupId";
                prm.Value = intGroupId;
                cmd.Parameters.Add(prm);
                db.ExecuteNonQuery(cmd, transaction);
                // The group row is deleted by name, last, after its id has been used.
                strQuery1 = "DELETE FROM tblGroups WHERE GroupName=@GroupName";
                strQuery1 = SetLanguageToQuery(db, strQuery1);
                cmd = db.GetSqlStringCommand(strQuery1);
                prm = cmd.CreateParameter();
                prm.DbType = DbType.String;
                prm.ParameterName = "@GroupName";
                prm.Value = strUserGroupName;
                cmd.Parameters.Add(prm);
                db.ExecuteNonQuery(cmd, transaction);
                blnResult = true;
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return blnResult;
        }

        /// <summary>
        /// This removes one user-to-group pair, found through the group's id. An unknown group
        /// gives id 0, and then nothing is deleted.
        /// </summary>
        public bool DeleteUserNameGroupList(Database db, DbTransaction transaction, string strUserName, string strUserGroup)
        {
            // Set to true after the delete runs, whether or not a row matched.
            bool blnResult = false;
            DbCommand cmd;
            string strQuery = "SELECT GroupId FROM tblGroups WHERE GroupName=@GroupName";
            strQuery = SetLanguageToQuery(db, strQuery);
            // The pair is matched on UserName and the GroupId read below, so the group name must
            // resolve to an id first.
            string strQuery1 = "DELETE FROM tblUserNameGroup WHERE UserName=@UserName AND GroupId=@GroupId";
            strQuery1 = SetLanguageToQuery(db, strQuery1);
            try
            {
                cmd = db.GetSqlStringCommand(strQuery);
                DbParameter prm = cmd.CreateParameter();
                prm.DbType = DbType.String;
                prm.ParameterName = "@GroupName";
                prm.Value = strUserGroup;
                cmd.Parameters.Add(prm);
                // The id is read in the caller's transaction, so a group added earlier in that
                // transaction resolves here.
                int intGroupId = Convert.ToInt32(db.ExecuteScalar(cmd, transaction));
                cmd = db.GetSqlStringCommand(strQuery1);
                prm = cmd.CreateParameter();
                prm.DbType = DbType.String;
                prm.ParameterName = "@UserName";
                prm.Value = strUserName;
                cmd.Parameters.Add(prm);

                prm = cmd.CreateParameter();
                prm.DbType = DbType.String;
                prm.ParameterName = "@GroupId";
                prm.Value = intGroupId;
                cmd.Parameters.Add(prm);
                db.ExecuteNonQuery(cmd, transaction);
                blnResult = true;
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return blnResult;
        }

        public DataSet GetHostList()
        {
            // Each host has a name, two description columns and optional IPv4 and IPv6 addresses,
            // sorted by HostName.
            string strQuery = "SELECT HostName,HostDescription1,HostDescription2,HostIPv4,HostIPv6 FROM tblHostDetails ORDER BY HostName";
            return ExcecuteDataSet(strQuery, "GetHostList");
        }

        public DataSet GetHostGroupList()
        {
            // Returns host groups sorted by HostGroupName with description and MaxLic.
            string strQuery = "SELECT HostGroupName,HostGroupDescription,MaxLic FROM tblHostGroups ORDER BY HostGroupName";
            return ExcecuteDataSet(strQuery, "GetHostGroupList");
        }

        public DataSet GetUserNameHostGroupList()
        {
            string strQuery = string.Empty;
            // A junction row's HostName can hold the host's name, its IPv4 or its IPv6 address.
            // The join accepts any of the three, so one host can appear on several rows if it has
            // several memberships.
            strQuery = ("SELECT tblHostDetails.HostName, tblHostGroups.HostGroupName " +
                        " FROM (tblHostDetails LEFT JOIN tblUserNameHostGroup ON tblHostDetails.HostName = tblUserNameHostGroup.HostName" +
                        " OR tblHostDetails.HostIPv4=tblUserNameHostGroup.HostName" +
                        " OR tblHostDetails.HostIPv6=tblUserNameHostGroup.HostName) LEFT JOIN tblHostGroups ON tblHostGroups.HostGroupId=tblUserNameHostGroup.HostGroupId" +
                        " ORDER BY tblHostDetails.HostName,tblHostDetails.HostIPv4,tblHostDetails.HostIPv6");
            // A junction row whose HostGroupId has no tblHostGroups row gives a NULL
            // HostGroupName, the same as a host with no membership.
            return ExcecuteDataSet(strQuery, "GetUserNameHostGroupList");
        }

        public DataSet GetUserNameHostGroupListFiltered()
        {
          
            string strQuery = string.Empty;
            // The IS NULL checks are needed because NOT IN on a NULL column is never true in SQL.
            // Without them, a host with no IPv4 or IPv6 address would be left out of the list. A
            // host is listed only when none of its name or addresses appears in any membership.
            strQuery = ("SELECT HostName,'' AS HostGroupName FROM tblHostDetails WHERE" + 
                            " HostName NOT IN (SELECT HostName FROM tblUserNameHostGroup)" +
                            " AND (HostIPv4 NOT IN (SELECT HostName FROM tblUserNameHostGroup) OR HostIPv4 IS NULL)" +
                            " AND (HostIPv6 NOT IN (SELECT HostName FROM tblUserNameHostGroup) OR HostIPv6 IS NULL)" +
                            " ORDER BY HostName"); 
             // The filtered list gives an empty string for the group, while the joined list gives
             // NULL, so callers that test for no group see both values.
             return ExcecuteDataSet(strQuery, "GetUserNameHostGroupList"); 
        }

        /// <summary>
        /// Adds or edits one host in the caller's transaction. The old key is the hidden name
        /// together with the hidden addresses. Example: stored row ('h', NULL, NULL), hidden name
        /// 'h' → the count matches by name alone, and the update writes the new name, descriptions
        /// and both addresses. A rename changes tblHostDetails only, and rows in
        /// tblUserNameHostGroup keep the HostName they were saved with.
        /// </summary>
        public bool AddUpdateHostName(Database db, DbTransaction transaction, string strHostName, string strHostDescription1, string strHostDescription2, string HostIPv4, string HostIPv6, string strHostNameHidden, string HostIPv4Hidden, string HostIPv6Hidden)
        {
            string strQuery = string.Empty;
            try
            {
                DbCommand cmd;
                DbParameter prm;

                // An empty hidden host name inserts a new host.
                if (strHostNameHidden != string.Empty)
                {
                    // The hidden key is the old name plus the old addresses. A NULL stored address
                    // also matches, so a host saved without addresses can still be found by name.
                    strQuery = "SELECT Count(HostName) FROM tblHostDetails WHERE HostName=@HostNameHidden AND (HostIPv4=@HostIPv4Hidden OR HostIPv4 IS NULL) AND (HostIPv6=@HostIPv6Hidden OR HostIPv6 IS NULL)";
                    // One prefix for the count text.
                    strQuery = SetLanguageToQuery(db, strQuery);
                    cmd = db.GetSqlStringCommand(strQuery);
                    // The three parameters are added in placeholder order: @HostNameHidden,
                    // @HostIPv4Hidden, @HostIPv6Hidden.
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.String;
                    prm.ParameterName = "@HostNameHidden";
                    prm.Value = strHostNameHidden;
                    cmd.Parameters.Add(prm);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.String;
                    prm.ParameterName = "@HostIPv4Hidden";
                    prm.Value = HostIPv4Hidden;
                    cmd.Parameters.Add(prm);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.String;
                    prm.ParameterName = "@HostIPv6Hidden";
                    prm.Value = HostIPv6Hidden;
                    cmd.Parameters.Add(prm);

                    // More than one stored row can match this key, so the count may exceed 1, and
                    // any non-zero count takes the update.
                    object objCount = db.ExecuteScalar(cmd, transaction);

                    // No match on the old name and addresses turns the edit into an insert.
                    if ((objCount.Equals(DBNull.Value)) || (objCount.Equals(0)))
                    {
                        strQuery = "INSERT INTO tblHostDetails (HostName,HostDescription1,HostDescription2,HostIPv4,HostIPv6) VALUES(@HostName,@HostDescription1,@HostDescription2,@HostIPv4,@HostIPv6)";
                    }
                    else
                    {
                        // The WHERE clause repeats the existence test exactly, so the update hits
                        // the same rows that were counted.
                        strQuery = "UPDATE  tblHostDetails SET HostName=@HostName,HostDescription1=@HostDescription1,HostDescription2=@HostDescription2,HostIPv4=@HostIPv4,HostIPv6=@HostIPv6 WHERE HostName=@HostNameHidden AND (HostIPv4=@HostIPv4Hidden OR HostIPv4 IS NULL) AND (HostIPv6=@HostIPv6Hidden OR HostIPv6 IS NULL)";
                    }
                    // The chosen insert or update gets one prefix.
                    strQuery = SetLanguageToQuery(db, strQuery);
                    cmd = db.GetSqlStringCommand(strQuery);
                    // Parameters are added in the UPDATE's placeholder order: the five new values,
                    // then the three hidden ones for the WHERE clause. The insert uses only the
                    // first five.
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.String;
                    prm.ParameterName = "@HostName";
                    prm.Value = strHostName;
                    cmd.Parameters.Add(prm);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.String;
                    prm.ParameterName = "@HostDescription1";
                    prm.Value = strHostDescription1;
                    cmd.Parameters.Add(prm);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.String;
                    prm.ParameterName = "@HostDescription2";
                    prm.Value = strHostDescription2;
                    cmd.Parameters.Add(prm);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.String;
                    prm.ParameterName = "@HostIPv4";
                    prm.Value = HostIPv4;
                    cmd.Parameters.Add(prm);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.String;
                    prm.ParameterName = "@HostIPv6";
                    prm.Value = HostIPv6;
                    cmd.Parameters.Add(prm);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.String;
                    prm.ParameterName = "@HostNameHidden";
                    prm.Value = strHostNameHidden;
                    cmd.Parameters.Add(prm);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.String;
                    prm.ParameterName = "@HostIPv4Hidden";
                    prm.Value = HostIPv4Hidden;
                    cmd.Parameters.Add(prm);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.String;
                    prm.ParameterName = "@HostIPv6Hidden";
                    prm.Value = HostIPv6Hidden;
                    cmd.Parameters.Add(prm);
                    // The number of changed rows is not checked, and the method returns true
                    // either way.
                    db.ExecuteNonQuery(cmd, transaction);
                }
                else
                {
                    // A new host is inserted without checking for one of the same name. A
                    // constraint failure throws to the caller.
                    strQuery = "INSERT INTO tblHostDetails (HostName,HostDescription1,HostDescription2,HostIPv4,HostIPv6) VALUES(@HostName,@HostDescription1,@HostDescription2,@HostIPv4,@HostIPv6)";
                    strQuery = SetLanguageToQuery(db, strQuery);
                    cmd = db.GetSqlStringCommand(strQuery);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.String;
                    prm.ParameterName = "@HostName";
                    prm.Value = strHostName;
                    cmd.Parameters.Add(prm);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.String;
                    prm.ParameterName = "@HostDescription1";
                    prm.Value = strHostDescription1;
                    cmd.Parameters.Add(prm);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.String;
                    prm.ParameterName = "@HostDescription2";
                    prm.Value = strHostDescription2;
                    cmd.Parameters.Add(prm);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.String;
                    prm.ParameterName = "@HostIPv4";
                    prm.Value = HostIPv4;
                    cmd.Parameters.Add(prm);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.String;
                    prm.ParameterName = "@HostIPv6";
                    prm.Value = HostIPv6;
                    cmd.Parameters.Add(prm);
                    db.ExecuteNonQuery(cmd, transaction);
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return true;
        }

        /// <summary>
        /// Adds or edits one host group. A rename updates tblHostGroups and then the wildcard rules
        /// of the three host item types that name the old group. An empty hidden name, or one with
        /// no stored row, inserts the group instead.
        /// </summary>
        public bool AddUpdateUserHostGroupName(Database db, DbTransaction transaction, string strUserHostGroup, string strUserHostGroupDesc, int intMaxLic, string strUserHostGroupHidden)
        {
            string strQuery = string.Empty;
            string strQuery1 = string.Empty;
            try
            {
                DbCommand cmd;
                DbParameter prm;

                // A non-empty hidden value is the host group's old name.
                if (strUserHostGroupHidden != string.Empty)
                {
                    // The old host group name is counted to choose between update and insert.
                    strQuery = "SELECT Count(HostGroupName) FROM tblHostGroups WHERE HostGroupName=@HostGroupNameHidden";
                    strQuery = SetLanguageToQuery(db, strQuery);
                    cmd = db.GetSqlStringCommand(strQuery);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.String;
                    prm.ParameterName = "@HostGroupNameHidden";
                    prm.Value = strUserHostGroupHidden;
                    cmd.Parameters.Add(prm);
                    // Counted in the caller's transaction.
                    object objCount = db.ExecuteScalar(cmd, transaction);

                    // When the old host group is missing, it is inserted and the wildcard rename
                    // is skipped.
                    if ((objCount.Equals(DBNull.Value)) || (objCount.Equals(0)))
                    {
                        strQuery = "INSERT INTO tblHostGroups (HostGroupName,HostGroupDescription,MaxLic) VALUES(@HostGroupName,@HostGroupDescription,@MaxLic)";
                    }
                    else
                    {
                        strQuery = "UPDATE  tblHostGroups SET HostGroupName=@HostGroupName,HostGroupDescription=@HostGroupDescription,MaxLic=@MaxLic WHERE HostGroupName=@HostGroupNameHidden";
                        // Host group rules can be keyed by host name, IPv4 or IPv6, so all three
                        // wildcard types move together with the group. Memberships use HostGroupId
                        // and need no change.
                        strQuery1 = "UPDATE tblWildcard SET ItemGroup=@HostGroupName WHERE ItemGroup=@HostGroupNameHidden AND (ItemType='Host' OR ItemType='HostIPv4' OR ItemType='HostIPv6')";
                        strQuery1 = SetLanguageToQuery(db, strQuery1);
                    }
                    // One prefix for whichever text was chosen.
                    strQuery = SetLanguageToQuery(db, strQuery);
                    cmd = db.GetSqlStringCommand(strQuery);
                    // Parameters follow the UPDATE placeholders: @HostGroupName,
                    // @HostGroupDescription, @MaxLic, @HostGroupNameHidden. The insert uses the
                    // first three.
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.String;
                    prm.ParameterName = "@HostGroupName";
                    prm.Value = strUserHostGroup;
                    cmd.Parameters.Add(prm);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.String;
                    prm.ParameterName = "@HostGroupDescription";
                    prm.Value = strUserHostGroupDesc;
                    cmd.Parameters.Add(prm);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.Int32;
                    prm.ParameterName = "@MaxLic";
                    prm.Value = intMaxLic;
                    cmd.Parameters.Add(prm);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.String;
                    prm.ParameterName = "@HostGroupNameHidden";
                    prm.Value = strUserHostGroupHidden;
                    cmd.Parameters.Add(prm);
                    db.ExecuteNonQuery(cmd, transaction);

                    // strQuery1 holds the wildcard rename only on the update path. It was prefixed
                    // when built and runs here as it stands.
                    if (strQuery1 != string.Empty)
                    {
                        cmd = db.GetSqlStringCommand(strQuery1);
                        prm = cmd.CreateParameter();
                        prm.DbType = DbType.String;
                        prm.ParameterName = "@HostGroupName";
                        prm.Value = strUserHostGroup;
                        cmd.Parameters.Add(prm);
                        prm = cmd.CreateParameter();
                        prm.DbType = DbType.String;
                        prm.ParameterName = "@HostGroupNameHidden";
                        prm.Value = strUserHostGroupHidden;
                        cmd.Parameters.Add(prm);
                        db.ExecuteNonQuery(cmd, transaction);
                    }

                }
                else
                {
                    // A new host group is inserted without checking for an existing name.
                    strQuery = "INSERT INTO tblHostGroups (HostGroupName,HostGroupDescription,MaxLic) VALUES(@HostGroupName,@HostGroupDescription,@MaxLic)";
                    strQuery = SetLanguageToQuery(db, strQuery);
                    cmd = db.GetSqlStringCommand(strQuery);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.String;
                    prm.ParameterName = "@HostGroupName";
                    prm.Value = strUserHostGroup;
                    cmd.Parameters.Add(prm);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.String;
                    prm.ParameterName = "@HostGroupDescription";
                    prm.Value = strUserHostGroupDesc;
                    cmd.Parameters.Add(prm);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.Int32;
                    prm.ParameterName = "@MaxLic";
                    prm.Value = intMaxLic;
                    cmd.Parameters.Add(prm);
                    db.ExecuteNonQuery(cmd, transaction);
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return true;
        }

        /// <summary>
        /// Applies one membership edit for a host, with groups given by name and stored by
        /// HostGroupId. Example: new 'HG2' with id 4 and old 'HG1' with id 2 → the host's id-2 row
        /// becomes id 4, unless the host already has an id-4 row. New 'None' with old 'HG1' deletes
        /// the id-2 row. New 'HG2' with no old name adds the id-4 row if missing. strHostName is
        /// compared exactly with the stored HostName.
        /// </summary>
        public bool AddUpdateUserNameHostGroupJunction(Database db, DbTransaction transaction, string strHostName, string strHostGroupName, string strHostGroupNameHidden)
        {
            string strQuery = string.Empty;
            // Both ids start at 0, which the branches below read as "no group".
            int intHostGroupId = 0;
            int intHostGroupIdHidden = 0;
            DbCommand cmd;
            DbParameter prm;

            // "None" keeps the new host group id at 0, which means no group.
            if (strHostGroupName != "None")
            {
                // The lookups run before the try block, so their exceptions reach the caller
                // directly.
                strQuery = "SELECT HostGroupId FROM tblHostGroups WHERE HostGroupName=@HostGroupName";
                cmd = db.GetSqlStringCommand(strQuery);
                prm = cmd.CreateParameter();
                prm.DbType = DbType.String;
                prm.ParameterName = "@HostGroupName";
                prm.Value = strHostGroupName;
                cmd.Parameters.Add(prm);
                intHostGroupId = Convert.ToInt32(db.ExecuteScalar(cmd, transaction));
            }
            // With no previous group, the old id stays 0.
            if (strHostGroupNameHidden != string.Empty)
            {
                strQuery = "SELECT HostGroupId FROM tblHostGroups WHERE HostGroupName=@HostGroupName";
                cmd = db.GetSqlStringCommand(strQuery);
                prm = cmd.CreateParameter();
                prm.DbType = DbType.String;
                prm.ParameterName = "@HostGroupName";
                prm.Value = strHostGroupNameHidden;
                cmd.Parameters.Add(prm);
                // An old group that no longer exists gives id 0 here, so the edit falls into the
                // add case.
                intHostGroupIdHidden = Convert.ToInt32(db.ExecuteScalar(cmd, transaction));
            }
            try
            {
                // Same id rules as the user membership method. An unknown or "None" group gives id
                // 0. Equal non-zero ids match no branch and leave the row as it is.
                if (intHostGroupId != 0 && intHostGroupIdHidden != 0 && intHostGroupId != intHostGroupIdHidden)
                {
                    // The column is HostGroupId but the parameter is named @GroupId. The name only
                    // has to match the placeholder in this text.
                    strQuery = "SELECT Count(HostName) FROM tblUserNameHostGroup WHERE HostName=@HostName AND HostGroupId=@GroupId";
                    strQuery = SetLanguageToQuery(db, strQuery);
                    cmd = db.GetSqlStringCommand(strQuery);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.String;
                    prm.ParameterName = "@HostName";
                    prm.Value = strHostName;
                    cmd.Parameters.Add(prm);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.String;
                    prm.ParameterName = "@GroupId";
                    prm.Value = intHostGroupId;
                    cmd.Parameters.Add(prm);
                    object objCount = db.ExecuteScalar(cmd, transaction);

                    // If the host is already in the new group, the method returns early. The row
                    // under the old group id stays as it was.
                    if ((objCount.Equals(DBNull.Value)) || (!objCount.Equals(0)))
                    {
                        return true;
                    }
                    // Only the host's row under the old id changes, and HostName is set to its own
                    // value. With no such row, nothing is updated and nothing is added.
                    strQuery = "UPDATE tblUserNameHostGroup SET HostName=@HostName,HostGroupId=@GroupId WHERE HostName=@HostName AND HostGroupId=@GroupIdHidden";
                    strQuery = SetLanguageToQuery(db, strQuery);
                    cmd = db.GetSqlStringCommand(strQuery);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.String;
                    prm.ParameterName = "@HostName";
                    prm.Value = strHostName;
                    cmd.Parameters.Add(prm);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.String;
                    prm.ParameterName = "@GroupId";
                    prm.Value = intHostGroupId;
                    cmd.Parameters.Add(prm);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.String;
                    prm.ParameterName = "@GroupIdHidden";
                    prm.Value = intHostGroupIdHidden;
                    cmd.Parameters.Add(prm);
                    // The number of changed rows is not checked.
                    db.ExecuteNonQuery(cmd, transaction);
                }
                else if (intHostGroupId == 0 && intHostGroupIdHidden != 0)
                {
                    // Clearing the host's group removes only its row for the old group id.
                    strQuery = "DELETE FROM tblUserNameHostGroup WHERE HostName=@HostName AND HostGroupId=@GroupIdHidden";
                    strQuery = SetLanguageToQuery(db, strQuery);
                    cmd = db.GetSqlStringCommand(strQuery);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.String;
                    prm.ParameterName = "@HostName";
                    prm.Value = strHostName;
                    cmd.Parameters.Add(prm);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.String;
                    prm.ParameterName = "@GroupIdHidden";
                    prm.Value = intHostGroupIdHidden;
                    cmd.Parameters.Add(prm);
                    db.ExecuteNonQuery(cmd, transaction);
                }
                else if (intHostGroupId != 0 && intHostGroupIdHidden == 0)
                {
                    // With no old group, the pair is counted first, so it is stored only once.
                    strQuery = "SELECT Count(HostName) FROM tblUserNameHostGroup WHERE HostName=@HostName AND HostGroupId=@GroupId";
                    strQuery = SetLanguageToQuery(db, strQuery);
                    cmd = db.GetSqlStringCommand(strQuery);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.String;
                    prm.ParameterName = "@HostName";
                    prm.Value = strHostName;
                    cmd.Parameters.Add(prm);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.String;
                    prm.ParameterName = "@GroupId";
                    prm.Value = intHostGroupId;
                    cmd.Parameters.Add(prm);
                    object objCount = db.ExecuteScalar(cmd, transaction);

                    // Zero or DBNull inserts, and any other count takes the same-value update.
                    if ((objCount.Equals(DBNull.Value)) || (objCount.Equals(0)))
                    {
                        // The membership row stores the host name and the numeric HostGroupId.
                        strQuery = "INSERT INTO tblUserNameHostGroup (HostName,HostGroupId) VALUES(@HostName,@GroupId)";
                    }
                    else
                    {
                        // Reached only when the row exists. The update writes back the same
                        // values.
                        strQuery = "UPDATE tblUserNameHostGroup SET HostName=@HostName,HostGroupId=@GroupId WHERE HostName=@HostName AND HostGroupId=@GroupId";
                    }
                    strQuery = SetLanguageToQuery(db, strQuery);
                    cmd = db.GetSqlStringCommand(strQuery);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.String;
                    prm.ParameterName = "@HostName";
                    prm.Value = strHostName;
                    cmd.Parameters.Add(prm);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.String;
                    prm.ParameterName = "@GroupId";
                    prm.Value = intHostGroupId;
                    cmd.Parameters.Add(prm);
                    db.ExecuteNonQuery(cmd, transaction);
                }
                else if (intHostGroupId == 0 && intHostGroupIdHidden == 0)
                {
                    // There is no old and no new host group, so nothing is stored.
                    return true;
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return true;
        }

        /// <summary>
        /// Removes a host by name, and its memberships stored under that name, in the caller's
        /// transaction. A missing host deletes nothing and the method still returns true.
        /// </summary>
        public bool DeleteHostName(Database db, DbTransaction transaction, string strHostName)
        {
            bool blnResult = false;
            DbCommand cmd;
            string strQuery = "DELETE  FROM tblHostDetails WHERE HostName=@HostName";
            strQuery = SetLanguageToQuery(db, strQuery);
            try
            {
                cmd = db.GetSqlStringCommand(strQuery);
                DbParameter prm = cmd.CreateParameter();
                prm.DbType = DbType.String;
                prm.ParameterName = "@HostName";
                prm.Value = strHostName;
                cmd.Parameters.Add(prm);
                // The host row is matched by HostName only, whatever its addresses.
                db.ExecuteNonQuery(cmd, transaction);
                // Memberships are matched on HostName only, so rows stored under the host's IP
                // addresses are not removed here.
                strQuery = "DELETE  FROM tblUserNameHostGroup WHERE HostName=@HostName";
                strQuery = SetLanguageToQuery(db, strQuery);
                cmd = db.GetSqlStringCommand(strQuery);
                prm = cmd.CreateParameter();
                prm.DbType = DbType.String;
                prm.ParameterName = "@HostName";
                prm.Value = strHostName;
                cmd.Parameters.Add(prm);
                db.ExecuteNonQuery(cmd, transaction);
                blnResult = true;
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return blnResult;
        }

        /// <summary>
        /// Removes a host group and its memberships in the caller's transaction. Wildcard rules of
        /// the host types that name the group are not changed. Example: group 'HG' with id 2 → the
        /// id-2 rows of tblUserNameHostGroup are deleted first, then the tblHostGroups row named
        /// 'HG'.
        /// </summary>
        public bool DeleteHostGroupName(Database db, DbTransaction transaction, string strHostGroupName)
        {
            bool blnResult = false;
            DbCommand cmd;
            string strQuery = "SELECT HostGroupId FROM tblHostGroups WHERE HostGroupName=@HostGroupName";
            strQuery = SetLanguageToQuery(db, strQuery);
            // Both texts are prefixed before the try, so every statement in this method carries
            // the language prefix.
            string strQuery1 = "DELETE FROM tblUserNameHostGroup WHERE HostGroupId=@GroupId";
            strQuery1 = SetLanguageToQuery(db, strQuery1);
            try
            {
                cmd = db.GetSqlStringCommand(strQuery);
                DbParameter prm = cmd.CreateParameter();
                prm.DbType = DbType.String;
                prm.ParameterName = "@HostGroupName";
                prm.Value = strHostGroupName;
                cmd.Parameters.Add(prm);
                // The host group id is read before its memberships and then the group are removed.
                // Reversing this order would leave the id unreadable.
                int intGroupId = Convert.ToInt32(db.ExecuteScalar(cmd, transaction));
                cmd = db.GetSqlStringCommand(strQuery1);
                prm = cmd.CreateParameter();
                prm.DbType = DbType.String;
                prm.ParameterName = "@GroupId";
                prm.Value = intGroupId;
                cmd.Parameters.Add(prm);
                db.ExecuteNonQuery(cmd, transaction);
                // The group row is deleted by name, last, after its id has been used.
                strQuery1 = "DELETE FROM tblHostGroups WHERE HostGroupName=@HostGroupName";
                strQuery1 = SetLanguageToQuery(db, strQuery1);
                cmd = db.GetSqlStringCommand(strQuery1);
                prm = cmd.CreateParameter();
                prm.DbType = DbType.String;
                prm.ParameterName = "@HostGroupName";
                prm.Value = strHostGroupName;
                cmd.Parameters.Add(prm);
                db.ExecuteNonQuery(cmd, transaction);
                blnResult = true;
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return blnResult;
        }

        /// <summary>
        /// This removes one host-to-group pair. An unknown group name gives id 0 and deletes
        /// nothing.
        /// </summary>
        public bool DeleteHostNameGroupList(Database db, DbTransaction transaction, string strHostName, string strHostGroup)
        {
            bool blnResult = false;
            DbCommand cmd;
            string strQuery = "SELECT HostGroupId FROM tblHostGroups WHERE HostGroupName=@HostGroupName";
            strQuery = SetLanguageToQuery(db, strQuery);
            // The host is matched exactly on the stored HostName, so a membership saved under an
            // address is removed only when that address is passed.
            string strQuery1 = "DELETE FROM tblUserNameHostGroup WHERE HostName=@HostName AND HostGroupId=@GroupId";
            strQuery1 = SetLanguageToQuery(db, strQuery1);
            try
            {
                cmd = db.GetSqlStringCommand(strQuery);
                DbParameter prm = cmd.CreateParameter();
                prm.DbType = DbType.String;
                prm.ParameterName = "@HostGroupName";
                prm.Value = strHostGroup;
                cmd.Parameters.Add(prm);
                int intGroupId = Convert.ToInt32(db.ExecuteScalar(cmd, transaction));
                cmd = db.GetSqlStringCommand(strQuery1);
                prm = cmd.CreateParameter();
                prm.DbType = DbType.String;
                prm.ParameterName = "@HostName";
                prm.Value = strHostName;
                cmd.Parameters.Add(prm);

                prm = cmd.CreateParameter();
                prm.DbType = DbType.String;
                prm.ParameterName = "@GroupId";
                prm.Value = intGroupId;
                cmd.Parameters.Add(prm);
                db.ExecuteNonQuery(cmd, transaction);
                blnResult = true;
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return blnResult;
        }

        /// <summary>
        /// This adds a user, its group and their membership, each where missing, in one
        /// transaction. It returns the result of the last step.
        /// </summary>
        public bool AddUpdateUserOptionFileData(Database db, DbTransaction transaction, string strUserName, string strUserGroup)
        {
            // Each step assigns blnResult, so the value returned is the junction call's, which is
            // true whenever the method returns.
            bool blnResult = false;
            try
            {               
                // Only a user or group that is not stored yet is inserted, with empty
                // descriptions and MaxLic 0; one that exists keeps its descriptions and limit.
                if (!RowExists(db, transaction, "tblUserDetails", "UserName", strUserName))
                    blnResult = AddUpdateUserName(db, transaction, strUserName, string.Empty, string.Empty, string.Empty, string.Empty);
                // The group check runs after the possible user insert, in the same transaction.
                // Example: user 'u' and group 'g' both new → 'u' is inserted with three empty
                // descriptions, 'g' with an empty description and MaxLic 0, then the junction call
                // reads the id of 'g' inside the transaction and adds the pair.
                if (!RowExists(db, transaction, "tblGroups", "GroupName", strUserGroup))
                    blnResult = AddUpdateUserGroupName(db, transaction, strUserGroup, string.Empty, 0, string.Empty);
                // An empty hidden group means membership is only added, never moved. An existing
                // membership in another group remains.
                blnResult = AddUpdateUserNameGroupJunction(db, transaction, strUserName, strUserGroup, string.Empty);
            }
            catch (Exception)
            {
                
                // throw; passes the exception on unchanged, so the caller can roll the transaction
                // back.
                throw;
            }
            return blnResult;
        }

        /// <summary>
        /// The host counterpart of AddUpdateUserOptionFileData, built from the same three steps.
        /// </summary>
        public bool AddUpdateHostOptionFileData(Database db, DbTransaction transaction, string strHostName, string strHostGroup)
        {
            // As in the user version, blnResult ends as the junction call's result.
            bool blnResult = false;
            try
            {
                // As for users, only a host or host group that is not stored yet is inserted; one
                // that exists keeps its descriptions, addresses and limit.
                if (!RowExists(db, transaction, "tblHostDetails", "HostName", strHostName))
                    blnResult = AddUpdateHostName(db, transaction, strHostName, string.Empty, string.Empty, string.Empty, string.Empty, string.Empty, string.Empty, string.Empty);
                // Example: host 'h' and group 'hg' both new → 'h' is inserted with empty
                // descriptions and addresses, 'hg' with an empty description and MaxLic 0, then
                // the membership is added using the id of 'hg' read inside the same transaction.
                if (!RowExists(db, transaction, "tblHostGroups", "HostGroupName", strHostGroup))
                    blnResult = AddUpdateUserHostGroupName(db, transaction, strHostGroup, string.Empty, 0, string.Empty);
                // This adds the host to the group only when that pair is not already present.
                blnResult = AddUpdateUserNameHostGroupJunction(db, transaction, strHostName, strHostGroup, string.Empty);
            }
            catch (Exception)
            {

                // Passed on unchanged so the caller can roll back.
                throw;
            }
            return blnResult;
        }

        /// <summary>
        /// True when the table holds a row whose column equals the value. The table and column are
        /// the caller's own constants.
        /// </summary>
        private bool RowExists(Database db, DbTransaction transaction, string strTable, string strColumn, string strValue)
        {
            // Table and column names cannot be bound as parameters, so they are joined into the
            // text while the compared value stays a parameter. Example:
            // ('tblGroups','GroupName','g') gives SELECT Count(GroupName) FROM tblGroups WHERE
            // GroupName=@Value, with the language prefix in front.
            DbCommand cmd = db.GetSqlStringCommand(SetLanguageToQuery(db, "SELECT Count(" + strColumn + ") FROM " + strTable + " WHERE " + strColumn + "=@Value"));
            DbParameter prm = cmd.CreateParameter();
            prm.DbType = DbType.String;
            prm.ParameterName = "@Value";
            prm.Value = strValue;
            cmd.Parameters.Add(prm);
            // Any count above zero means present, so a name stored twice also counts as existing.
            return Convert.ToInt32(db.ExecuteScalar(cmd, transaction)) > 0;
        }

        public DataSet GetWildcardList(string strItemType)
        {
            // The catch passes exceptions on unchanged. A null strItemType fails at the Equals
            // call below.
            try
            {
                string strQuery = string.Empty;
                // "Host" selects every item type except Feature, Server and User, so it covers
                // Host, HostIPv4 and HostIPv6 together. Any other value is matched exactly.
                if (strItemType.Equals("Host"))
                {
                    // Every ItemType other than the three listed falls into this list, so any
                    // further type would appear under "Host" unless it is added to the exclusions.
                    strQuery = "SELECT ItemType,Wildcard,ItemGroup FROM tblWildcard WHERE ItemType NOT IN('Feature','Server','User') ORDER BY ItemType";
                }
                else
                {
                    // Single quotes are doubled so that the type stays one SQL string literal.
                    strQuery = "SELECT ItemType,Wildcard,ItemGroup FROM tblWildcard WHERE ItemType='" + strItemType.Replace("'", "''") + "' ORDER BY ItemType";
                }
                // The result has the columns ItemType, Wildcard and ItemGroup in that order,
                // sorted by ItemType.
                return ExcecuteDataSet(strQuery, "GetWildcardList");
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// This adds a wildcard rule or edits one identified by its old type, wildcard and group.
        /// </summary>
        public bool AddWildcardFeatureList(Database db, DbTransaction transaction, string strItemType, string strWildcard, string strItemGroup, string strItemGroupHidden, string strWildcardHidden, string strItemTypeHidden)
        {
            string strQuery = string.Empty;
            try
            {
                DbCommand cmd;
                DbParameter prm;

                // A non-empty hidden group marks an edit of an existing rule. The rule is
                // identified by the old type, wildcard and group together.
                if (strItemGroupHidden != string.Empty)
                {
                    // The old rule is found only when all three old values match one stored rule.
                    // For example, type 'Feature', wildcard 'w' and group 'G' must all match.
                    strQuery = "SELECT Count(ItemType) FROM tblWildcard WHERE ItemType=@ItemTypeHidden AND Wildcard=@WildcardHidden AND ItemGroup=@ItemGroupHidden";
                    strQuery = SetLanguageToQuery(db, strQuery);
                    cmd = db.GetSqlStringCommand(strQuery);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.String;
                    prm.ParameterName = "@ItemTypeHidden";
                    // An empty hidden type means the type was not changed, so the new type is used
                    // to find the old row.
                    if (strItemTypeHidden.Equals(string.Empty))
                    {
                        prm.Value = strItemType;
                    }
                    else
                    {
                        prm.Value = strItemTypeHidden;  
                    }                    
                    cmd.Parameters.Add(prm);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.String;
                    prm.ParameterName = "@WildcardHidden";
                    prm.Value = strWildcardHidden;
                    cmd.Parameters.Add(prm);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.String;
                    prm.ParameterName = "@ItemGroupHidden";
                    prm.Value = strItemGroupHidden;
                    cmd.Parameters.Add(prm);

                    // The count runs in the caller's transaction.
                    object objCount = db.ExecuteScalar(cmd, transaction);

                    // If the old rule is no longer present, the edit becomes an insert of the new
                    // rule.
                    if ((objCount.Equals(DBNull.Value)) || (objCount.Equals(0)))
                    {
                        // The insert uses the new values only, and none of the old values is
                        // needed.
                        strQuery = "INSERT INTO tblWildcard (ItemType,Wildcard,ItemGroup) VALUES(@ItemType,@Wildcard,@ItemGroup)";
                        strQuery = SetLanguageToQuery(db, strQuery);
                        cmd = db.GetSqlStringCommand(strQuery);
                        prm = cmd.CreateParameter();
                        prm.DbType = DbType.String;
                        prm.ParameterName = "@ItemType";
                        prm.Value = strItemType;
                        cmd.Parameters.Add(prm);
                        prm = cmd.CreateParameter();
                        prm.DbType = DbType.String;
                        prm.ParameterName = "@Wildcard";
                        prm.Value = strWildcard;
                        cmd.Parameters.Add(prm);
                        prm = cmd.CreateParameter();
                        prm.DbType = DbType.String;
                        prm.ParameterName = "@ItemGroup";
                        prm.Value = strItemGroup;
                        cmd.Parameters.Add(prm);
                    }
                    else
                    {
                        // Every row holding the old triple is changed at once, so duplicates of
                        // that rule all take the new values.
                        strQuery = "UPDATE tblWildcard SET ItemType=@ItemType,Wildcard=@Wildcard,ItemGroup=@ItemGroup WHERE ItemType=@ItemTypeHidden AND Wildcard=@WildcardHidden AND ItemGroup=@ItemGroupHidden";
                        strQuery = SetLanguageToQuery(db, strQuery);
                        cmd = db.GetSqlStringCommand(strQuery);
                        prm = cmd.CreateParameter();
                        prm.DbType = DbType.String;
                        prm.ParameterName = "@ItemType";
                        prm.Value = strItemType;
                        cmd.Parameters.Add(prm);
                        prm = cmd.CreateParameter();
                        prm.DbType = DbType.String;
                        prm.ParameterName = "@Wildcard";
                        prm.Value = strWildcard;
                        cmd.Parameters.Add(prm);
                        prm = cmd.CreateParameter();
                        prm.DbType = DbType.String;
                        prm.ParameterName = "@ItemGroup";
                        prm.Value = strItemGroup;
                        cmd.Parameters.Add(prm);
                        prm = cmd.CreateParameter();
                        prm.DbType = DbType.String;
                        prm.ParameterName = "@ItemTypeHidden";
                        // This uses the same fallback as the existence check, so the update
                        // targets exactly the row that was counted.
                        if (strItemTypeHidden.Equals(string.Empty))
                        {
                            prm.Value = strItemType;
                        }
                        else
                        {
                            prm.Value = strItemTypeHidden;
                        }
                        cmd.Parameters.Add(prm);
                        prm = cmd.CreateParameter();
                        prm.DbType = DbType.String;
                        prm.ParameterName = "@WildcardHidden";
                        prm.Value = strWildcardHidden;
                        cmd.Parameters.Add(prm);
                        prm = cmd.CreateParameter();
                        prm.DbType = DbType.String;
                        prm.ParameterName = "@ItemGroupHidden";
                        prm.Value = strItemGroupHidden;
                        cmd.Parameters.Add(prm);
                    }
                    // Runs whichever command the branch built. Both branches leave cmd ready with
                    // its parameters.
                    db.ExecuteNonQuery(cmd, transaction);
                }
                else
                {
                    // A new rule is inserted without a duplicate check, so the same triple can be
                    // stored twice if the table allows it.
                    strQuery = "INSERT INTO tblWildcard (ItemType,Wildcard,ItemGroup) VALUES(@ItemType,@Wildcard,@ItemGroup)";
                    strQuery = SetLanguageToQuery(db, strQuery);
                    cmd = db.GetSqlStringCommand(strQuery);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.String;
                    prm.ParameterName = "@ItemType";
                    prm.Value = strItemType;
                    cmd.Parameters.Add(prm);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.String;
                    prm.ParameterName = "@Wildcard";
                    prm.Value = strWildcard;
                    cmd.Parameters.Add(prm);
                    prm = cmd.CreateParameter();
                    prm.DbType = DbType.String;
                    prm.ParameterName = "@ItemGroup";
                    prm.Value = strItemGroup;
                    cmd.Parameters.Add(prm);
                    db.ExecuteNonQuery(cmd, transaction);
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return true;
        }

        /// <summary>
        /// Removes one wildcard rule in the caller's transaction. A rule that is not stored deletes
        /// nothing, and the method still returns true.
        /// </summary>
        public bool DeleteWildcardFeatureList(Database db, DbTransaction transaction, string strItemType, string strWildcard, string strItemGroup)
        {
            bool blnResult = false;
            DbCommand cmd;
            DbParameter prm;
            // A rule is removed only when all three columns match. A rule with the same wildcard
            // under another type or group is kept.
            string strQuery = "DELETE FROM tblWildcard WHERE ItemType=@ItemType AND Wildcard=@Wildcard AND ItemGroup=@ItemGroup";
            strQuery = SetLanguageToQuery(db, strQuery);
            try
            {
                cmd = db.GetSqlStringCommand(strQuery);
                prm = cmd.CreateParameter();
                prm.DbType = DbType.String;
                prm.ParameterName = "@ItemType";
                prm.Value = strItemType;
                cmd.Parameters.Add(prm);
                prm = cmd.CreateParameter();
                prm.DbType = DbType.String;
                prm.ParameterName = "@Wildcard";
                prm.Value = strWildcard;
                cmd.Parameters.Add(prm);
                prm = cmd.CreateParameter();
                prm.DbType = DbType.String;
                prm.ParameterName = "@ItemGroup";
                prm.Value = strItemGroup;
                cmd.Parameters.Add(prm);
                // Zero rows affected is not an error.
                db.ExecuteNonQuery(cmd, transaction);
                blnResult = true;
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return blnResult;
        }       

        private DataSet ExcecuteDataSet(string strQuery, string strMethodName)
        {
            // Stays null only if an exception is thrown, and then the method does not return.
            DataSet dsResult = null;
            DbCommand cmd;
            // Lists are read through the default configured database, on a connection of their own
            // and outside any caller transaction. They show committed data only, not changes still
            // pending in an open transaction.
            Database db = DatabaseFactory.CreateDatabase();
            string strLanguage = string.Empty;
            try
            {
                // This uses the same provider test as SetLanguageToQuery. Keep the two in step so
                // list reads and writes run under the same language setting.
                if (db.DbProviderFactory.ToString().Equals("System.Data.OleDb.OleDbFactory"))
                {
                    strLanguage = string.Empty;
                }
                else
                {
                    // The trailing space separates the SET statement from the query text joined
                    // after it.
                    strLanguage = "SET LANGUAGE us_english; ";
                }
                // Example: 'SELECT ServerName,...' becomes 'SET LANGUAGE us_english; SELECT
                // ServerName,...' for a provider other than OleDb.
                strQuery = strLanguage + strQuery;
                cmd = db.GetSqlStringCommand(strQuery);
                // A timeout of 0 tells ADO.NET to wait for the command with no time limit.
                cmd.CommandTimeout = 0;
                // No transaction is passed, so the Database opens and closes its own connection
                // for this call.
                dsResult = db.ExecuteDataSet(cmd);
            }
            catch (Exception ex)
            {
                // Exceptions reach the caller, and no partial DataSet is returned.
                throw ex;
            }
            return dsResult;
        }

        /// <summary>
        /// Every statement run for a provider other than OleDb is prefixed with SET LANGUAGE
        /// us_english. This fixes how the server reads date and language-dependent text in that
        /// batch. OleDb gets the query unchanged. The batch still returns the count as its scalar,
        /// because SET produces no result set.
        /// </summary>
        private string SetLanguageToQuery(Database DB, string strQuery)
        {
            // The factory's string form is compared exactly with the OleDb factory's type name, so
            // every other provider gets the prefix. Example: 'DELETE FROM tblGroups ...' becomes
            // 'SET LANGUAGE us_english; DELETE FROM tblGroups ...'.
            if (!DB.DbProviderFactory.ToString().Equals("System.Data.OleDb.OleDbFactory"))
            {
                strQuery = "SET LANGUAGE us_english; " + strQuery;
            }
            return strQuery;
        }
    }
}
