// 代替部品: Crypt ActiveX コントロール (neoCRYPTLib) のフォーム用ラッパー AxneoCRYPTLib.AxCrypt。
// Mono では AxHost がコントロールを載せられない (CreateControl が NotSupportedException、COM の生成には
// ole32.dll が要る) ため、NDLC040 が呼ぶメンバーだけを持つマネージ コントロールとして、RC4 の暗号化を
// ここで行う。001_AxneoCRYPTLib のプロジェクトがこのファイルを取り込む。
using System.Security.Cryptography;
using System.Text;
using System.Windows.Forms;

namespace AxneoCRYPTLib
{
    public class AxCrypt : Control
    {
        // RC4 の状態表 (Close 後と OpenRC4 前は null)
        private byte[] m_S;
        private int m_i;
        private int m_j;

        // パスワードのバイト列 (システムのコードページ) のハッシュ値を鍵に RC4 を始める。
        // 鍵はハッシュ値の全バイトなので、ソルトに回す残りのバイトは無い (createSalt は結果を変えない)。
        public virtual void OpenRC4(string password, neoCRYPTLib.RC4HashALG hashAlgorithm, bool createSalt)
        {
            byte[] key;
            using (HashAlgorithm hash = hashAlgorithm == neoCRYPTLib.RC4HashALG.RC4HashSHA ? (HashAlgorithm)SHA1.Create() : MD5.Create())
            {
                key = hash.ComputeHash(Encoding.Default.GetBytes(password));
            }
            m_S = new byte[256];
            for (int i = 0; i < 256; i++)
            {
                m_S[i] = (byte)i;
            }
            for (int i = 0, j = 0; i < 256; i++)
            {
                j = (j + m_S[i] + key[i % key.Length]) & 0xFF;
                byte t = m_S[i]; m_S[i] = m_S[j]; m_S[j] = t;
            }
            m_i = 0;
            m_j = 0;
        }

        // データを RC4 の鍵ストリームと XOR して返す。ストリームは呼び出しをまたいで続く (復号も同じ操作)。
        public virtual object Encrypt(object data, object final)
        {
            byte[] bytIn = (byte[])data;
            byte[] bytOut = new byte[bytIn.Length];
            for (int n = 0; n < bytIn.Length; n++)
            {
                m_i = (m_i + 1) & 0xFF;
                m_j = (m_j + m_S[m_i]) & 0xFF;
                byte t = m_S[m_i]; m_S[m_i] = m_S[m_j]; m_S[m_j] = t;
                bytOut[n] = (byte)(bytIn[n] ^ m_S[(m_S[m_i] + m_S[m_j]) & 0xFF]);
            }
            return bytOut;
        }

        // 鍵を捨てる。開いていなくても何もしないで戻る。
        public virtual void Close()
        {
            m_S = null;
        }
    }
}
