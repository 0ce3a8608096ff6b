/*
 * Stores asset bytes through the data layer, encrypting them with the business unit's tenant key
 * when the global encrypt option is on, and reads them back, decrypting when needed. StoreAsset
 * fills exactly one of two slots, raw bytes or an encrypted stream, and always passes the
 * plaintext length alongside. GetAsset reads that length and the stored form back from the same
 * row. EncryptAssets and DecryptAssets read each selected asset through GetAsset and write it
 * again through StoreAsset under the same ID and run. The encrypt option in force at that moment
 * therefore decides the form each asset ends up in.
 */
using System;
using System.IO;
using System.Collections.Generic;
using Talrarix.Model.Apis;
using Talrarix.Encryption;
using Cybevex.Model;
using Cybevex.Dal;

namespace Cybevex.Controller
{
    public class AssetStorageController
    {
        /// <summary>
        /// Returns the ID the asset was stored under. A supplied assetID is reused as is, which
        /// lets EncryptDecryptAssets rewrite an asset under its own ID. Without one, a fresh GUID
        /// string is made.
        /// </summary>
        public static string StoreAsset(System.Guid businessUnitGuid, byte[] data, Guid runID, Guid? assetID = null)
        {
            string id = null;
            if (assetID.HasValue)
            {
                id = assetID.Value.ToString();
            }
            else
            {
                id = System.Guid.NewGuid().ToString();
            }


            // After this branch exactly one of dataToStore and dataStream is non-null. The data
            // layer receives both, so it can tell which form it was given.
            bool encryptData = GlobalOptionsController.GetEncryptData();
            byte[] dataToStore = null;
            Stream dataStream = null;
            if (encryptData)
            {
                dataStream = new SlicedMemoryStream();
                // The stored tenant key is passed through AppDecrypt first, and the result is the
                // key used to encrypt the data.
                Security.EncryptToStream(dataStream, data, Security.AppDecrypt(BusinessUnitController.GetTenantKey(businessUnitGuid)));
                // The stream is rewound so the data layer reads the encrypted bytes from the start
                // rather than from the end of the write.
                dataStream.Position = 0;
            }
            else
            {
                dataToStore = data;
            }

            // The length passed is that of the plaintext, not the encrypted stream. GetAsset hands
            // it back, and EncryptDecryptAssets sizes its buffer from it. A null data array is
            // stored with length 0.
            Cybevex.Dal.DataService.Instance().StoreAsset(DbUtils.Conn(), dataToStore, businessUnitGuid, id, runID, dataStream, data != null ? data.Length : 0);
            if (dataStream != null)
            {
                dataStream.Dispose();
            }

            return id;
        }

        /// <summary>
        /// Column 0 holds the length, 1 the raw bytes, 2 the encrypted bytes and 3 the owning
        /// business unit, whose tenant key decrypts column 2. Raw bytes take precedence when both
        /// are present. The result is null, with length 0, when no row matches. It is also null
        /// when both data columns are null, but length then keeps the stored value. The caller must
        /// dispose the returned stream.
        /// </summary>
        public static Stream GetAsset(string id, out int length)
        {
            length = 0;
            using (System.Data.Common.DbDataReader dr = Cybevex.Dal.DataService.Instance().GetAsset(DbUtils.Conn(), id))
            {
                if (dr.Read())
                {
                    length = dr.GetInt32(0);
                    
                    if (!dr.IsDBNull(1))
                    {
                        //No encryption
                        return DbUtils.ReadStream(dr, 1);
                    }
                    else if (!dr.IsDBNull(2))
                    {
                        return Security.Decrypt(DbUtils.ReadStream(dr, 2), Security.AppDecrypt(BusinessUnitController.GetTenantKey(dr.GetGuid(3))));
                    }
                }
            }

            return null;
        }

        /// <summary>
        /// Only AssetID and RunID are filled on each Asset; the data itself is not loaded. The list
        /// is empty when nothing matches.
        /// </summary>
        public static List<Asset> AssetsForRunID(Guid businessUnitGuid, Guid runID)
        {
            List<Asset> retVal = new List<Asset>();
            using (System.Data.Common.DbDataReader dr = Cybevex.Dal.DataService.Instance().AssetsForRunID(DbUtils.Conn(), businessUnitGuid, runID))
            {
                while (dr.Read())
                {
                    Asset c = new Asset();
                    c.AssetID = DbUtils.ToGuid(dr["AssetId"]);
                    c.RunID = DbUtils.ToGuid(dr["RunId"]);
                    retVal.Add(c);
                }
            }

            return retVal;
        }

        public static void NewRunID(Guid oldRunID, Guid newRunID)
        {
            Cybevex.Dal.DataService.Instance().AssetNewRunID(DbUtils.Conn(), oldRunID, newRunID);
        }

        public static void EncryptAssets()
        {
            EncryptDecryptAssets(false);
        }

        public static void DecryptAssets()
        {
            EncryptDecryptAssets(true);
        }

        /// <summary>
        /// DecryptAssets passes true and EncryptAssets false, and the flag goes straight to
        /// GetAllAssets. The business units are walked one at a time, and within each the assets
        /// are rewritten one by one while the reader is still open.
        /// </summary>
        private static void EncryptDecryptAssets(bool encryptedOnly)
        {
            var businessUnits = BusinessUnitController.GetBusinessUnitsList();

            foreach (BusinessUnitListItem businessUnit in businessUnits)
            {
                using (System.Data.Common.DbDataReader dr = Cybevex.Dal.DataService.Instance().GetAllAssets(DbUtils.Conn(), businessUnit.BusinessUnitGuid, encryptedOnly))
                {
                    while (dr.Read())
                    {
                        Stream data;
                        int datalength;
                        // Each asset is fetched again by ID, so the decryption in GetAsset applies
                        // whatever form the asset is currently stored in.
                        data = AssetStorageController.GetAsset(dr["ID"].ToString(), out datalength);
                        try
                        {
                            if (data != null)
                            {
                                // datalength is the plaintext length recorded by StoreAsset. If
                                // the stream ends early, the rest of the buffer stays zero-filled.
                                byte[] buff = new byte[datalength];
                                // Read is repeated until all datalength bytes are filled or the
                                // stream ends.
                                int total = 0;
                                int read;
                                while (total < buff.Length && (read = data.Read(buff, total, buff.Length - total)) > 0)
                                {
                                    total += read;
                                }
                                // The original RunID and ID are reused, so the asset keeps its
                                // identity while its stored form follows the current encrypt
                                // option.
                                AssetStorageController.StoreAsset(businessUnit.BusinessUnitGuid, buff, (Guid)dr["RunID"], (Guid)dr["ID"]);
                            }
                        }
                        finally
                        {
                            // The finally disposes the stream even when StoreAsset throws.
                            if (data != null)
                            {
                                data.Dispose();
                            }
                        }
                    }
                }
            }
        }
    }
}
