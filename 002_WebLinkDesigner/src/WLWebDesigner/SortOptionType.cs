/*
 * Lists three sort option kinds; Basic, RecordManagement and Field take the implicit values 0, 1
 * and 2.
 */
using System;
using System.CodeDom;
using System.Security.Permissions;

/******************************************************************************
Description:  Type for all sort options
******************************************************************************/
namespace WLWebDesigner
{
    public enum SortOptionType
    {
        Basic,

        RecordManagement,

        Field
    }
}
