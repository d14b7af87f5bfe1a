/*
 * Base for leaf nodes of the sync tree: the constructor runs the shared initialization and marks
 * the node as an item. All three child-list members throw NotImplementedException, so code that
 * walks the tree must check IsItem before asking for children. The count stays abstract and is
 * supplied by each leaf.
 */
using System;
using System.Collections.Generic;
using Welbetor.FM.FMHCSyncToolLib;

namespace Welbetor.FM.FMHCSyncTool.Component
{
    /// <summary>
    /// FMSyncDataItemのベースクラス
    /// </summary>
    internal abstract class FMHCSyncDataItem : FMHCSyncDataBase
    {
        //コンストラクタ
        public FMHCSyncDataItem(Guid _dataId,Guid _parentId)
        {
            DefaultInit(_dataId,_parentId);
            IsItem = true;
        }
        /// <summary>
        /// 子の作成の禁止
        /// </summary>
        /// <param name="_data"></param>
        /// <returns></returns>
        public override bool AddItem(IFMHCSyncData _data)
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// 子の削除の禁止
        /// </summary>
        /// <returns></returns>
        public override bool RemoveItems()
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// 自身にdataChildrenはありえない
        /// </summary>
        /// <returns></returns>
        public override List<IFMHCSyncData> GetDataChildren()
        {
            throw new NotImplementedException();
        }
    }
}
