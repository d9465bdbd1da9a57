// Stand-in for Galtarix.BCDBCom, the capture system's batch-catalog client (a COM library): the catalog's
// modules (table Process), users and groups (UserProfile, UserRight, GroupMember), batches (BatchCatalog) and
// counters (BatchCatalogVars), read and written in the system database of the Galtarix.IKdoLib stand-in
// (<ServerPath>/Database/ACSystem.db; tables in database/acsystem.sql). Called by 012 (ACDataReader) and 005.
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using Galtarix.IKdoLib;

namespace Galtarix.BCDBCom
{
    public class ProcessRow
    {
        public string UniqueID;
        public int ProcessID;
        public string Name;
        public string Description;
        public bool Deleted;
    }

    public class UserRow
    {
        public int ProfilePrimaryKey;
        public string UserID;
        public string Name;
        public string Description;
        public bool Linked;
    }

    public class RightsRow
    {
        public string RightID;
        public bool Deleted;
    }

    public class GroupRow
    {
        public int ProfilePrimaryKey;
        public string Name;
    }

    public interface BatchCatDBClient
    {
        bool IsDatabaseOpen();
        void OpenDatabase();
        void OpenDatabaseExclusively();
        void CloseDatabase();
        Array GetFunctionProcessesArr();
        Array GetUsersArr();
        Array GetAssignedRightsArr(int nProfilePrimaryKey, int nRightType);
        Array GetMemberGroupsArr(int nProfilePrimaryKey);
        void DeleteUser(int nProfilePrimaryKey);
        int GetBatchCount();
        string GetProcessName(int nProcessID);
        int RetrieveNextExternalBatchID();
        void UpdateNextExternalBatchID(int nNextID);
        int RetrieveNextSequencenumber();
        void UpdateNextSequenceNumber(int nNextNumber);
    }

    public partial class BatchCatDBClientClass : BatchCatDBClient
    {
        private KdoDatabase m_oDatabase;

        public bool IsDatabaseOpen()
        {
            return m_oDatabase != null && m_oDatabase.IsOpen;
        }

        public void OpenDatabase()
        {
            if (IsDatabaseOpen())
                return;
            m_oDatabase = new KdoDatabaseClass();
            m_oDatabase.Open();
        }

        /// <summary>Opens the catalog for a change of its counters; SQLite serialises the writes themselves.</summary>
        public void OpenDatabaseExclusively()
        {
            OpenDatabase();
        }

        public void CloseDatabase()
        {
            if (m_oDatabase != null)
                m_oDatabase.Close();
            m_oDatabase = null;
        }

        public Array GetFunctionProcessesArr()
        {
            List<ProcessRow> oRows = new List<ProcessRow>();
            KdoRecordset oRs = Query("SELECT UniqueID, ProcessID, Name, Description, Deleted FROM Process ORDER BY ProcessID");
            for (; !oRs.EOF; oRs.MoveNext())
                oRows.Add(new ProcessRow
                {
                    UniqueID = oRs.get_FieldValueString("UniqueID"),
                    ProcessID = oRs.get_FieldValueLong("ProcessID"),
                    Name = oRs.get_FieldValueString("Name"),
                    Description = oRs.get_FieldValueString("Description"),
                    Deleted = oRs.get_FieldValueShort("Deleted") != 0
                });
            oRs.Close();
            return oRows.ToArray();
        }

        /// <summary>The users (not the groups) of the catalog.</summary>
        public Array GetUsersArr()
        {
            List<UserRow> oRows = new List<UserRow>();
            KdoRecordset oRs = Query("SELECT ProfilePrimaryKey, UserID, Name, Description, Linked FROM UserProfile WHERE IsGroup = 0 ORDER BY ProfilePrimaryKey");
            for (; !oRs.EOF; oRs.MoveNext())
                oRows.Add(new UserRow
                {
                    ProfilePrimaryKey = oRs.get_FieldValueLong("ProfilePrimaryKey"),
                    UserID = oRs.get_FieldValueString("UserID"),
                    Name = oRs.get_FieldValueString("Name"),
                    Description = oRs.get_FieldValueString("Description"),
                    Linked = oRs.get_FieldValueShort("Linked") != 0
                });
            oRs.Close();
            return oRows.ToArray();
        }

        /// <summary>The rights of one type (2 modules, 3 batch classes) given to a user or group.</summary>
        public Array GetAssignedRightsArr(int nProfilePrimaryKey, int nRightType)
        {
            List<RightsRow> oRows = new List<RightsRow>();
            KdoRecordset oRs = Query("SELECT RightID, Deleted FROM UserRight WHERE ProfilePrimaryKey = @nKey AND RightType = @nType",
                "nKey", nProfilePrimaryKey, "nType", nRightType);
            for (; !oRs.EOF; oRs.MoveNext())
                oRows.Add(new RightsRow { RightID = oRs.get_FieldValueString("RightID"), Deleted = oRs.get_FieldValueShort("Deleted") != 0 });
            oRs.Close();
            return oRows.ToArray();
        }

        /// <summary>The groups a user is a member of.</summary>
        public Array GetMemberGroupsArr(int nProfilePrimaryKey)
        {
            List<GroupRow> oRows = new List<GroupRow>();
            KdoRecordset oRs = Query("SELECT g.ProfilePrimaryKey, g.Name FROM GroupMember m JOIN UserProfile g ON g.ProfilePrimaryKey = m.GroupPrimaryKey WHERE m.MemberPrimaryKey = @nKey",
                "nKey", nProfilePrimaryKey);
            for (; !oRs.EOF; oRs.MoveNext())
                oRows.Add(new GroupRow { ProfilePrimaryKey = oRs.get_FieldValueLong("ProfilePrimaryKey"), Name = oRs.get_FieldValueString("Name") });
            oRs.Close();
            return oRows.ToArray();
        }

        public void DeleteUser(int nProfilePrimaryKey)
        {
            Execute("DELETE FROM UserRight WHERE ProfilePrimaryKey = @nKey; DELETE FROM GroupMember WHERE MemberPrimaryKey = @nKey OR GroupPrimaryKey = @nKey; DELETE FROM UserProfile WHERE ProfilePrimaryKey = @nKey",
                "nKey", nProfilePrimaryKey);
        }

        public int GetBatchCount()
        {
            KdoRecordset oRs = Query("SELECT COUNT(*) AS BatchCount FROM BatchCatalog");
            int nCount = oRs.get_FieldValueLong("BatchCount");
            oRs.Close();
            return nCount;
        }

        public string GetProcessName(int nProcessID)
        {
            KdoRecordset oRs = Query("SELECT Name FROM Process WHERE ProcessID = @nID", "nID", nProcessID);
            string strName = oRs.EOF ? "" : oRs.get_FieldValueString("Name");
            oRs.Close();
            return strName;
        }

        public int RetrieveNextExternalBatchID()
        {
            return ReadCounter("NextExternalBatchID");
        }

        public void UpdateNextExternalBatchID(int nNextID)
        {
            Execute("UPDATE BatchCatalogVars SET NextExternalBatchID = @nValue WHERE ID = 1", "nValue", nNextID);
        }

        public int RetrieveNextSequencenumber()
        {
            return ReadCounter("NextSequenceNumber");
        }

        public void UpdateNextSequenceNumber(int nNextNumber)
        {
            Execute("UPDATE BatchCatalogVars SET NextSequenceNumber = @nValue WHERE ID = 1", "nValue", nNextNumber);
        }

        private int ReadCounter(string strField)
        {
            KdoRecordset oRs = Query("SELECT " + strField + " FROM BatchCatalogVars WHERE ID = 1");
            int nValue = oRs.get_FieldValueLong(strField);
            oRs.Close();
            return nValue;
        }

        private KdoCommand NewCommand(string strSQL, object[] aoParameters)
        {
            if (!IsDatabaseOpen())
                throw new COMException("The batch catalog is not open.", unchecked((int)0x80040E4D));
            KdoCommand oCommand = m_oDatabase.GetNewCommand(strSQL, CommandType.KdoCmdText);
            for (int i = 0; i + 1 < aoParameters.Length; i += 2)
                oCommand.AddParameter((string)aoParameters[i], aoParameters[i + 1], 0, ParameterType.KdoParameterInput);
            return oCommand;
        }

        private KdoRecordset Query(string strSQL, params object[] aoParameters)
        {
            return NewCommand(strSQL, aoParameters).OpenRecordset();
        }

        private void Execute(string strSQL, params object[] aoParameters)
        {
            NewCommand(strSQL, aoParameters).Execute();
        }
    }
}
