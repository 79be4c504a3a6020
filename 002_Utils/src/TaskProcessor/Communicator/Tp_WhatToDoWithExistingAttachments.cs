/*
 * Records what to do with attachments a document already has (ignore, keep, delete all, or delete
 * those named in a list), together with that list of names. Both values are read from and written
 * to prefixed keys in an INI section, and FromIni builds an instance through Get.
 */
using System;
using System.Collections.Generic;

using Utils;

namespace TaskProcessor.Communicator
{
    public class Tp_WhatToDoWithExistingAttachments : Tp_Base
    {
        /// <summary>
        /// Stored as its integer value; Ignore is 0 and is also what Get returns when the key is
        /// missing.
        /// </summary>
        public enum Action
        {
            Ignore = 0,
            Keep,
            DeleteAll,
            DeleteByList
        }

        public Action action;

        /// <summary>
        /// Stays null when the key is missing, since Get passes null as the default.
        /// </summary>
        public List<string> listForDeleting = null;

        /// <summary>
        /// Public static so other code can refer to the same key name that Get and Set use.
        /// </summary>
        public static String ActionEntryName => "Att_Action";
        

        public static Tp_WhatToDoWithExistingAttachments FromIni(IniFile ini, string section, string entryNamePrefix = "")
        {
            Tp_WhatToDoWithExistingAttachments instance = new Tp_WhatToDoWithExistingAttachments();
            instance.Get(ini, section, entryNamePrefix);
            return instance;
        }

         public override void Get(IniFile ini, string section, string entryNamePrefix = "")
        {
            this.action = (Action)ini.GetInt(section, entryNamePrefix + Tp_WhatToDoWithExistingAttachments.ActionEntryName, (int)Action.Ignore);
            this.listForDeleting = ini.GetStringList(section, entryNamePrefix + "Att_ListForDeleting", null);
        }

        public override void Set(IniFile ini, string section, string entryNamePrefix = "")
        {
            ini.SetInt(section, entryNamePrefix + Tp_WhatToDoWithExistingAttachments.ActionEntryName, (int)action          );
            ini.SetStringList(section, entryNamePrefix + "Att_ListForDeleting", listForDeleting);
        }
    }
}
