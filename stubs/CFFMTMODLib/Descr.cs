// Stand-in for the format conversion / printing engine (COM library CFFMTMODLib): the descriptors of a product, a
// project, a work and a task that CFFmtRun fills and reads, and the work type bit numbers.
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace CFFMTMODLib
{
    #region FMTWKWorkTypeConstant
    /// <summary>
    /// Bit numbers of the work type flags handed to FMTWorkExecute (callers clear them with their UpdateWorkType
    /// helper; ZALDALIN names the same bits WorkType.ERROROUT and WorkType.TRACE).
    /// </summary>
    public enum FMTWKWorkTypeConstant
    {
        FMTWorkAnyCustom = 1,
        FMTWorkAnyProcess = 3
    }
    #endregion

    #region ProductDescr
    /// <summary>A product of the catalogue (row of FMTPRODUCT).</summary>
    public class ProductDescr
    {
        public int ID { get; set; }
        public string Name { get; set; } = "";
        public string Comment { get; set; } = "";
    }
    #endregion

    #region ProjectDescr
    /// <summary>A project of a product (row of FMTPROJECT).</summary>
    public class ProjectDescr
    {
        // Key of the row once read from or written to the catalogue.
        internal int m_iId;

        public string Name { get; set; } = "";
        public string Comment { get; set; } = "";
        public string Licence { get; set; } = "";
        public int Type { get; set; }
        public int FamilyID { get; set; }
        public int FormatID { get; set; }
        public int ProductID { get; set; }
        public int OriginID { get; set; }
    }
    #endregion

    #region TaskDescr
    /// <summary>One task of a work, as GetTask returns it; a slot past the last task gives an empty name.</summary>
    public class TaskDescr
    {
        public string Name { get; set; } = "";
        public string Param { get; set; } = "";
    }
    #endregion

    #region WorkDescr
    /// <summary>
    /// A work of a project (row of FMTWORK) with its ordered task list (rows of FMTTASK). The task list is edited
    /// here (PutWork, AddWork, DelWork) and saved by CFFmtRun.FMTAddWork / FMTUpdateWork.
    /// </summary>
    public class WorkDescr
    {
        #region Members
        internal int m_iId;
        internal int m_iProjectId;
        internal List<string[]> m_lstTasks = new List<string[]>();
        #endregion

        #region Properties
        public string Name { get; set; } = "";
        public string Comment { get; set; } = "";
        public string ExeName { get; set; } = "";
        public int OriginID { get; set; }
        public int WorkType { get; set; }
        public string Version { get; set; } = "";
        #endregion

        #region Tasks
        /// <summary>Replaces the task in slot p_iIndex; the slot just past the last one appends a task.</summary>
        public void PutWork(short p_iIndex, string p_strName, string p_strParam, string p_strOptions)
        {
            if (p_iIndex < 0 || p_iIndex > m_lstTasks.Count)
                throw new COMException("Task " + p_iIndex + " does not exist in work [" + Name + "].", CFFmtRun._E_FAIL_);

            string[] l_arrTask = new string[] { p_strName ?? "", p_strParam ?? "", p_strOptions ?? "" };
            if (p_iIndex == m_lstTasks.Count)
                m_lstTasks.Add(l_arrTask);
            else
                m_lstTasks[p_iIndex] = l_arrTask;
        }

        /// <summary>Appends a task.</summary>
        public void AddWork(string p_strName, string p_strParam, string p_strOptions)
        {
            m_lstTasks.Add(new string[] { p_strName ?? "", p_strParam ?? "", p_strOptions ?? "" });
        }

        /// <summary>Removes the task in slot p_iIndex; the following tasks move down one slot.</summary>
        public void DelWork(short p_iIndex)
        {
            if (p_iIndex < 0 || p_iIndex >= m_lstTasks.Count)
                throw new COMException("Task " + p_iIndex + " does not exist in work [" + Name + "].", CFFmtRun._E_FAIL_);

            m_lstTasks.RemoveAt(p_iIndex);
        }

        /// <summary>Fills p_oTask with the task in slot p_iIndex, or with an empty task past the last one.</summary>
        public void GetTask(short p_iIndex, TaskDescr p_oTask)
        {
            if (p_iIndex >= 0 && p_iIndex < m_lstTasks.Count)
            {
                p_oTask.Name = m_lstTasks[p_iIndex][0];
                p_oTask.Param = m_lstTasks[p_iIndex][1];
            }
            else
            {
                p_oTask.Name = "";
                p_oTask.Param = "";
            }
        }
        #endregion
    }
    #endregion
}
