// 代替部品: Digest ActiveX コントロール (neoDIGESTLib) のフォーム用ラッパー AxneoDIGESTLib.AxDigest。
// Mono では AxHost がコントロールを載せられない (CreateControl が NotSupportedException、COM の生成には
// ole32.dll が要る) ため、NDLC040 が呼ぶメンバーだけを持つマネージ コントロールとして、MD5 / SHA-1 の
// ダイジェストをここで計算する。002_AxneoDIGESTLib のプロジェクトがこのファイルを取り込む。
using System.Security.Cryptography;
using System.Windows.Forms;

namespace AxneoDIGESTLib
{
    public class AxDigest : Control
    {
        // Open で選んだハッシュ (Close 後は null)
        private HashAlgorithm m_Hash;

        // アルゴリズムを選んで新しいダイジェストを始める
        public virtual void Open(neoDIGESTLib.HASHALG algorithm)
        {
            Close();
            m_Hash = algorithm == neoDIGESTLib.HASHALG.HashSHA ? (HashAlgorithm)SHA1.Create() : MD5.Create();
        }

        // データを続けて加える
        public virtual void Add(object data)
        {
            byte[] bytData = (byte[])data;
            m_Hash.TransformBlock(bytData, 0, bytData.Length, null, 0);
        }

        // それまでに加えたデータのハッシュ値 (byte[])
        public virtual object GetHashValue()
        {
            m_Hash.TransformFinalBlock(new byte[0], 0, 0);
            return m_Hash.Hash;
        }

        public virtual void Close()
        {
            if (m_Hash != null)
            {
                m_Hash.Dispose();
                m_Hash = null;
            }
        }
    }
}
