/*
 * Gives nodes that own children a list of child nodes that is created on first use. Count, get and
 * add create the list when needed through an atomic compare-exchange. Add and clear lock on the
 * list instance, and the two protected finders search children by DataType. Remove and the finders
 * never create the list, so on a node that has never been used they do nothing or return null.
 */
using System;
using System.Collections.Generic;
using Welbetor.FM.FMHCSyncToolLib;
using System.Collections.Concurrent;
using System.Threading;

namespace Welbetor.FM.FMHCSyncTool.Component
{
    /// <summary>
    /// FMHCSyncDataのコンポジットベースクラス
    /// </summary>
    internal abstract class FMHCSyncDataComposite : FMHCSyncDataBase
    {
        //リスト情報
        protected List<IFMHCSyncData>  m_childList;             //リスト

        //コンストラクタ
        public FMHCSyncDataComposite(Guid _dataId,Guid _parentId):base()
        {
            base.DefaultInit(_dataId, _parentId);
            base.IsItem = false;
            // Left null so that the list is only created by the first call that needs it.
            m_childList = null;
        }

        /// <summary>
        /// リスト要素数の取得
        /// </summary>
        /// <returns></returns>
        public override int GetDataCount()
        {
            // CompareExchange installs a new list only if the field is still null, so concurrent
            // first calls all end up using the same list.
            if (m_childList == null) Interlocked.CompareExchange(ref m_childList, new List<IFMHCSyncData>(), null);
            return m_childList.Count;
        }

        /// <summary>
        /// 子リストの取得
        /// </summary>
        /// <returns></returns>
        public override List<IFMHCSyncData> GetDataChildren()
        {
            if (m_childList == null) Interlocked.CompareExchange(ref m_childList, new List<IFMHCSyncData>(), null);
            // The live list is returned, not a copy. Later adds and clears are visible to the
            // caller, and changes the caller makes affect this node.
            return m_childList;
        }

        /// <summary>
        /// データ(子)の追加
        /// </summary>
        /// <param name="_data"></param>
        /// <returns></returns>
        public override bool AddItem(IFMHCSyncData _data)
        {
            if (m_childList == null) Interlocked.CompareExchange(ref m_childList, new List<IFMHCSyncData>(), null);
            // Add and Clear lock on the same list object; the field is never replaced once set, so
            // every lock uses one object.
            lock(m_childList)
            {
                m_childList.Add(_data);
            }
            return true;
        }

        /// <summary>
        /// データ(子)の除去
        /// </summary>
        /// <returns></returns>
        public override bool RemoveItems()
        {

            if ( m_childList != null)
            {
                lock(m_childList)
                {
                    m_childList.Clear();
                }
            }
            return true;
        }

        /// <summary>
        /// 子としての要素に、指定した条件に一致するものがあるかを調べる
        /// </summary>
        /// <param name="_dataType"></param>
        /// <returns></returns>
        protected IFMHCSyncData FindData(int _dataType)
        {
            IFMHCSyncData item = null;
            if (m_childList != null)
            {
                // Returns the first child in insertion order whose DataType matches, or null if
                // none does. For example, on the root, 1001 finds the HC child that was added
                // first.
                item = m_childList.Find(match => {
                    if(match.DataType == _dataType){
                        return true;
                    }
                    else{
                        return false;
                    }
                });
            }
            return item;
        }

        /// <summary>
        /// 子としての要素に、指定した条件に一致するものがあるかを調べる
        /// </summary>
        /// <param name="_dataType"></param>
        /// <returns></returns>
        protected List<IFMHCSyncData> FindDatas(int _dataType)
        {
            // Null when the list was never created, but an empty list when it exists and nothing
            // matches, so callers must handle both.
            List<IFMHCSyncData> items = null;
            if (m_childList != null)
            {
                items = m_childList.FindAll(match => {
                    if(match.DataType == _dataType){
                        return true;
                    }
                    else{
                        return false;
                    }
                });
            }
            return items;
        }
    }
}
