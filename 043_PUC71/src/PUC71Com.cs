using System.Collections;
using System.Windows.Forms;

namespace PUC71
{
    public class PUC71Com
    {
        #region 定数

        #region iniファイル
        /// <summary>
        /// PRR01
        /// </summary>
        public const string INI_KEY_XMLFILE_PRR01 = "PRR01";
        /// <summary>
        /// PRR02
        /// </summary>
        public const string INI_KEY_XMLFILE_PRR02 = "PRR02";
        #endregion

        #region XMLファイル
        /// <summary>
        /// PRR01.xml
        /// </summary>
        public const string FILE_XML_PRR01 = "PRR01.xml";
        /// <summary>
        /// PRR02.xml
        /// </summary>
        public const string FILE_XML_PRR02 = "PRR02.xml";
        #endregion


        /// <summary>
        /// 定数 INIファイルエラー
        /// </summary>
        public const int INIFILEERROR = -98;
        /// <summary>
        /// 定数 ファイルエラー
        /// </summary>
        public const int FILEERROR = -99;
        /// <summary>
        /// 定数 開封エラー(603)
        /// </summary>
        public const int KAIFUERROR_603 = 603;
        /// <summary>
        /// 定数 開封エラー(604)
        /// </summary>
        public const int KAIFUERROR_604 = 604;
        /// <summary>
        /// 定数 エラーコード
        /// </summary>
        public const int ERROR_608 = 608;

       /// <summary>
        /// 定数 通知内容コードがスケジュール内
        /// </summary>
        public const int ERROR_999 = 999;

        /// <summary>
        /// 定数 未開封
        /// </summary>
        public const int MIKAIFU_ERR = -1;
        /// <summary>
        /// 定数 開封に失敗
        /// </summary>
        public const int KAKAIFU_ERR = -2;

        /// <summary>
        /// 定数 通常受理
        /// </summary>
        public const int NORMAL = 0;

        /// <summary>
        /// 定数 集信不可
        /// </summary>
        public const int RCERROR = -1;
        /// <summary>
        /// 定数 受付エラー(警告)
        /// </summary>
        public const int RCERRORK = -2;
        /// <summary>
        /// 定数 集信可(エラー)
        /// </summary>
        public const int RCERRORU = -3;
        /// <summary>
        /// 定数 集信不可(スケジュールエラー)
        /// </summary>
        public const int RCERRORS = -4;
        /// <summary>
        /// 定数 中止
        /// </summary>
        public const int CANCEL = -8;
        /// <summary>
        /// 定数 システムエラー
        /// </summary>
        public const int SYSERROR = -9;

        /// <summary>
        /// 送信経路（電送）
        /// </summary>
        public const string DENSOU = "1";
        /// <summary>
        /// 送信経路（電送）
        /// </summary>
        public const string GAIBU = "2";

        /// <summary>
        /// 制度１介護保険
        /// </summary>
        public const string SEIDO_CD_KAIGO = "0";
        /// <summary>
        /// 制度２国保
        /// </summary>
        public const string SEIDO_CD_KOKUHO = "1";
        /// <summary>
        /// 制度３後期
        /// </summary>
        public const string SEIDO_CD_KOKI = "2";

        /// <summary>
        /// 制度 介護保険
        /// </summary>
        public const string SEIDO_NAME_KAIGO = "介護";
        /// <summary>
        /// 制度 国保
        /// </summary>
        public const string SEIDO_NAME_KOKUHO = "国保";
        /// <summary>
        /// 制度 後期
        /// </summary>
        public const string SEIDO_NAME_KOKI = "後期高齢";

        /// <summary>
        /// 後期高齢移管
        /// </summary>
        public const string KOKIIKAN_CD_0 = "0";
        /// <summary>
        /// 後期高齢移管
        /// </summary>
        public const string KOKIIKAN_CD_1 = "1";
        /// <summary>
        /// 性別コード
        /// </summary>
        public const string SEIBETSU_MALE = "1";
        /// <summary>
        /// 性別コード
        /// </summary>
        public const string SEIBETSU_FEMALE = "2";

        /// <summary>
        ///１＿年次_介護
        /// </summary>
        public const string DATATYPE_NENJI_KAIGO = "Z12";
        /// <summary>
        ///2＿年次_介護
        /// </summary>
        public const string DATATYPE_NENJI_KOKUHO = "Z22";
        /// <summary>
        ///３＿年次_介護
        /// </summary>
        public const string DATATYPE_NENJI_KOKI = "Z32";
        /// <summary>
        ///１＿年次_介護
        /// </summary>
        public const string DATATYPE_NENJI_KAIGO_N = "Z11";
        /// <summary>
        ///2＿年次_介護
        /// </summary>
        public const string DATATYPE_NENJI_KOKUHO_N = "Z21";
        /// <summary>
        ///３＿年次_介護
        /// </summary>
        public const string DATATYPE_NENJI_KOKI_N = "Z31";
        /// <summary>
        /// 月次_介護
        /// </summary>
        public const string DATATYPE_GETSUJI_KAIGO = "Z1A";
        /// <summary>
        /// 月次_国保
        /// </summary>
        public const string DATATYPE_GETSUJI_KOKUHO = "Z2A";
        /// <summary>
        /// 月次_後期
        /// </summary>
        public const string DATATYPE_GETSUJI_KOKI = "Z3A";

        /// <summary>
        /// 給付時不可フラグ、要回答フラグ、遺族回答要フラグ
        /// </summary>
        public const string YUKO_1 = "1";
        /// <summary>
        /// 給付時不可フラグ、要回答フラグ、遺族回答要フラグ
        /// </summary>
        public const string YUKO_2 = "2";

        /// <summary>
        /// These codes are strings, compared with the text read from the file, so leading zeros and
        /// exact length matter. "501" and "0501" are different values.
        /// </summary>
        public const string GIMUSYACD_NENKIN_501 = "501";
        public const string GIMUSYACD_NENKIN_594 = "594";
        public const string GIMUSYACD_NENKIN_595 = "595";
        public const string GIMUSYACD_NENKIN_596 = "596";
        public const string GIMUSYACD_NENKIN_597 = "597";
        public const string GIMUSYACD_NENKIN_598 = "598";
        public const string GIMUSYACD_NENKIN_599 = "599";
        public const string GIMUSYACD_NENKIN_600 = "600";
        public const string GIMUSYACD_NENKIN_601 = "601";
        public const string GIMUSYACD_NENKIN_602 = "602";
        public const string GIMUSYACD_NENKIN_603 = "603";
        public const string GIMUSYACD_NENKIN_604 = "604";
        public const string GIMUSYACD_NENKIN_605 = "605";
        public const string GIMUSYACD_NENKIN_606 = "606";
        public const string GIMUSYACD_NENKIN_684 = "684";
        public const string GIMUSYACD_NENKIN_685 = "685";
        public const string GIMUSYACD_NENKIN_686 = "686";
        public const string GIMUSYACD_NENKIN_687 = "687";
        public const string GIMUSYACD_NENKIN_700 = "700";
        /// <summary>
        /// "999" is both a code in this set and ERR_CODE_999. Which one a field holds depends on
        /// where it was read from.
        /// </summary>
        public const string GIMUSYACD_NENKIN_999 = "999";

        
        /// <summary>
        /// 通知内容コード（年次）
        /// </summary>
        public const string TSUCHI_NENJI_01 = "01";

        /// <summary>
        /// 通知内容コード（月次）
        /// </summary>
        public const string TSUCHI_GETSUJI_01 = "01";
        /// <summary>
        /// 通知内容コード（月次）
        /// </summary>
        public const string TSUCHI_GETSUJI_31 = "31";
        /// <summary>
        /// 通知内容コード（月次）
        /// </summary>
        public const string TSUCHI_GETSUJI_41 = "41";
        /// <summary>
        /// 通知内容コード（月次）
        /// </summary>
        public const string TSUCHI_GETSUJI_61 = "61";
        /// <summary>
        /// 通知内容コード（月次）
        /// </summary>
        public const string TSUCHI_GETSUJI_81 = "81";

        /// <summary>
        /// 各種区分（年次）
        /// </summary>
        public const string KAKUSYUKUBUN_NENJI_01 = "01";
        /// <summary>
        /// 各種区分（年次）
        /// </summary>
        public const string KAKUSYUKUBUN_NENJI_02 = "02";
        /// <summary>
        /// 各種区分（年次）
        /// </summary>
        public const string KAKUSYUKUBUN_NENJI_03 = "03";

        /// <summary>
        /// 各種区分（月次）
        /// </summary>
        public const string KAKUSYUKUBUN_GETSUJI_00 = "00";
        /// <summary>
        /// 各種区分（月次）
        /// </summary>
        public const string KAKUSYUKUBUN_GETSUJI_01 = "01";
        /// <summary>
        /// 各種区分（月次）
        /// </summary>
        public const string KAKUSYUKUBUN_GETSUJI_02 = "02";
        /// <summary>
        /// 各種区分（月次）
        /// </summary>
        public const string KAKUSYUKUBUN_GETSUJI_03 = "03";
        /// <summary>
        /// 各種区分（月次）
        /// </summary>
        public const string KAKUSYUKUBUN_GETSUJI_04 = "04";
        /// <summary>
        /// 各種区分（月次）
        /// </summary>
        public const string KAKUSYUKUBUN_GETSUJI_70 = "70";

        /// <summary>
        /// カテゴリーコード 媒体コード
        /// </summary>
        public const string CATEGORY_MEDIACD = "005";
        /// <summary>
        /// カテゴリーコード 特別徴収義務者コード
        /// </summary>
        public const string CATEGORY_GIMUSYACD = "003";
        /// <summary>
        /// カテゴリーコード 特別徴収制度コード
        /// </summary>
        public const string CATEGORY_SEIDOCD = "010";
        /// <summary>
        /// カテゴリーコード 後期高齢移管コード
        /// </summary>
        public const string CATEGORY_KOKIIKANCD = "011";

        /// <summary>
        /// エラーコード
        /// </summary>
        public const string ERR_CODE_301 = "301";
        /// <summary>
        /// エラーコード
        /// </summary>
        public const string ERR_CODE_302 = "302";
        /// <summary>
        /// エラーコード
        /// </summary>
        public const string ERR_CODE_303 = "303";
        /// <summary>
        /// エラーコード
        /// </summary>
        public const string ERR_CODE_304 = "304";
        /// <summary>
        /// エラーコード
        /// </summary>
        public const string ERR_CODE_305 = "305";
        /// <summary>
        /// エラーコード
        /// </summary>
        public const string ERR_CODE_306 = "306";
        /// <summary>
        /// エラーコード
        /// </summary>
        public const string ERR_CODE_307 = "307";
        /// <summary>
        /// エラーコード
        /// </summary>
        public const string ERR_CODE_308 = "308";
        /// <summary>
        /// エラーコード
        /// </summary>
        public const string ERR_CODE_309 = "309";
        /// <summary>
        /// エラーコード
        /// </summary>
        public const string ERR_CODE_310 = "310";
        /// <summary>
        /// エラーコード
        /// </summary>
        public const string ERR_CODE_311 = "311";
        /// <summary>
        /// エラーコード
        /// </summary>
        public const string ERR_CODE_312 = "312";
        /// <summary>
        /// エラーコード
        /// </summary>
        public const string ERR_CODE_313 = "313";
        /// <summary>
        /// エラーコード
        /// </summary>
        public const string ERR_CODE_314 = "314";
        /// <summary>
        /// エラーコード
        /// </summary>
        public const string ERR_CODE_315 = "315";
        /// <summary>
        /// エラーコード
        /// </summary>
        public const string ERR_CODE_316 = "316";
        /// <summary>
        /// エラーコード
        /// </summary>
        public const string ERR_CODE_401 = "401";
        /// <summary>
        /// エラーコード
        /// </summary>
        public const string ERR_CODE_402 = "402";
        /// <summary>
        /// エラーコード
        /// </summary>
        public const string ERR_CODE_403 = "403";
        /// <summary>
        /// エラーコード
        /// </summary>
        public const string ERR_CODE_404 = "404";
        /// <summary>
        /// エラーコード
        /// </summary>
        public const string ERR_CODE_405 = "405";
        /// <summary>
        /// エラーコード
        /// </summary>
        public const string ERR_CODE_406 = "406";
        /// <summary>
        /// エラーコード
        /// </summary>
        public const string ERR_CODE_407 = "407";
        /// <summary>
        /// エラーコード
        /// </summary>
        public const string ERR_CODE_408 = "408";
        /// <summary>
        /// エラーコード
        /// </summary>
        public const string ERR_CODE_409 = "409";
        /// <summary>
        /// エラーコード
        /// </summary>
        public const string ERR_CODE_410 = "410";
        /// <summary>
        /// エラーコード
        /// </summary>
        public const string ERR_CODE_411 = "411";
        /// <summary>
        /// エラーコード
        /// </summary>
        public const string ERR_CODE_412 = "412";
        /// <summary>
        /// エラーコード
        /// </summary>
        public const string ERR_CODE_413 = "413";
        /// <summary>
        /// エラーコード
        /// </summary>
        public const string ERR_CODE_414 = "414";
        /// <summary>
        /// エラーコード
        /// </summary>
        public const string ERR_CODE_415 = "415";
        /// <summary>
        /// エラーコード
        /// </summary>
        public const string ERR_CODE_416 = "416";
        /// <summary>
        /// エラーコード
        /// </summary>
        public const string ERR_CODE_417 = "417";
        /// <summary>
        /// エラーコード
        /// </summary>
        public const string ERR_CODE_418 = "418";
        /// <summary>
        /// エラーコード
        /// </summary>
        public const string ERR_CODE_419 = "419";
        /// <summary>
        /// エラーコード
        /// </summary>
        public const string ERR_CODE_420 = "420";
        /// <summary>
        /// エラーコード
        /// </summary>
        public const string ERR_CODE_421 = "421";
        /// <summary>
        /// エラーコード
        /// </summary>
        public const string ERR_CODE_422 = "422";
        /// <summary>
        /// エラーコード
        /// </summary>
        public const string ERR_CODE_423 = "423";
        /// <summary>
        /// エラーコード
        /// </summary>
        public const string ERR_CODE_424 = "424";
        /// <summary>
        /// エラーコード
        /// </summary>
        public const string ERR_CODE_425 = "425";
        /// <summary>
        /// エラーコード
        /// </summary>
        public const string ERR_CODE_426 = "426";
        /// <summary>
        /// エラーコード
        /// </summary>
        public const string ERR_CODE_427 = "427";
        /// <summary>
        /// エラーコード
        /// </summary>
        public const string ERR_CODE_428 = "428";
        /// <summary>
        /// エラーコード
        /// </summary>
        public const string ERR_CODE_429 = "429";
        /// <summary>
        /// エラーコード
        /// </summary>
        public const string ERR_CODE_430 = "430";
        /// <summary>
        /// エラーコード
        /// </summary>
        public const string ERR_CODE_431 = "431";
        /// <summary>
        /// エラーコード
        /// </summary>
        public const string ERR_CODE_432 = "432";
        /// <summary>
        /// エラーコード
        /// </summary>
        public const string ERR_CODE_433 = "433";
        /// <summary>
        /// エラーコード
        /// </summary>
        public const string ERR_CODE_434 = "434";
        /// <summary>
        /// エラーコード
        /// </summary>
        public const string ERR_CODE_435 = "435";
        /// <summary>
        /// エラーコード
        /// </summary>
        public const string ERR_CODE_436 = "436";
        /// <summary>
        /// エラーコード
        /// </summary>
        public const string ERR_CODE_437 = "437";
        /// <summary>
        /// エラーコード
        /// </summary>
        public const string ERR_CODE_438 = "438";
        /// <summary>
        /// エラーコード
        /// </summary>
        public const string ERR_CODE_439 = "439";
        /// <summary>
        /// エラーコード
        /// </summary>
        public const string ERR_CODE_440 = "440";
        /// <summary>
        /// エラーコード
        /// </summary>
        public const string ERR_CODE_441 = "441";
        /// <summary>
        /// エラーコード
        /// </summary>
        public const string ERR_CODE_442 = "442";
        /// <summary>
        /// エラーコード
        /// </summary>
        public const string ERR_CODE_443 = "443";
        /// <summary>
        /// エラーコード
        /// </summary>
        public const string ERR_CODE_444 = "444";
        /// <summary>
        /// エラーコード
        /// </summary>
        public const string ERR_CODE_445 = "445";
        /// <summary>
        /// エラーコード
        /// </summary>
        public const string ERR_CODE_446 = "446";
        /// <summary>
        /// エラーコード
        /// </summary>
        public const string ERR_CODE_447 = "447";
        /// <summary>
        /// エラーコード
        /// </summary>
        public const string ERR_CODE_448 = "448";
        /// <summary>
        /// エラーコード
        /// </summary>
        public const string ERR_CODE_449 = "449";
        /// <summary>
        /// エラーコード
        /// </summary>
        public const string ERR_CODE_450 = "450";
        /// <summary>
        /// エラーコード
        /// </summary>
        public const string ERR_CODE_451 = "451";
        /// <summary>
        /// エラーコード
        /// </summary>
        public const string ERR_CODE_452 = "452";
        /// <summary>
        /// エラーコード
        /// </summary>
        public const string ERR_CODE_453 = "453";
        /// <summary>
        /// エラーコード
        /// </summary>
        public const string ERR_CODE_454 = "454";
        /// <summary>
        /// エラーコード
        /// </summary>
        public const string ERR_CODE_501 = "501";
        /// <summary>
        /// エラーコード
        /// </summary>
        public const string ERR_CODE_502 = "502";
        /// <summary>
        /// エラーコード
        /// </summary>
        public const string ERR_CODE_503 = "503";
        /// <summary>
        /// エラーコード
        /// </summary>
        public const string ERR_CODE_504 = "504";
        /// <summary>
        /// エラーコード
        /// </summary>
        public const string ERR_CODE_505 = "505";
        /// <summary>
        /// エラーコード
        /// </summary>
        public const string ERR_CODE_506 = "506";
        /// <summary>
        /// エラーコード
        /// </summary>
        public const string ERR_CODE_507 = "507";
        /// <summary>
        /// エラーコード
        /// </summary>
        public const string ERR_CODE_508 = "508";
        /// <summary>
        /// エラーコード
        /// </summary>
        public const string ERR_CODE_509 = "509";
        /// <summary>
        /// エラーコード
        /// </summary>
        public const string ERR_CODE_510 = "510";
        /// <summary>
        /// エラーコード
        /// </summary>
        public const string ERR_CODE_511 = "511";
        /// <summary>
        /// エラーコード
        /// </summary>
        public const string ERR_CODE_512 = "512";
        /// <summary>
        /// エラーコード
        /// </summary>
        public const string ERR_CODE_513 = "513";
        /// <summary>
        /// エラーコード
        /// </summary>
        public const string ERR_CODE_514 = "514";
        /// <summary>
        /// エラーコード
        /// </summary>
        public const string ERR_CODE_515 = "515";
        /// <summary>
        /// エラーコード
        /// </summary>
        public const string ERR_CODE_516 = "516";
        /// <summary>
        /// エラーコード
        /// </summary>
        public const string ERR_CODE_517 = "517";
        /// <summary>
        /// エラーコード
        /// </summary>
        public const string ERR_CODE_518 = "518";
        /// <summary>
        /// エラーコード
        /// </summary>
        public const string ERR_CODE_519 = "519";
        /// <summary>
        /// エラーコード
        /// </summary>
        public const string ERR_CODE_520 = "520";
        /// <summary>
        /// エラーコード
        /// </summary>
        public const string ERR_CODE_521 = "521";
        /// <summary>
        /// エラーコード
        /// </summary>
        public const string ERR_CODE_522 = "522";
        /// <summary>
        /// エラーコード
        /// </summary>
        public const string ERR_CODE_523 = "523";

        /// <summary>
        /// エラーコード
        /// </summary>
        public const string ERR_CODE_601 = "601";
        /// <summary>
        /// エラーコード
        /// </summary>
        public const string ERR_CODE_602 = "602";
        /// <summary>
        /// エラーコード
        /// </summary>
        public const string ERR_CODE_603 = "603";
        /// <summary>
        /// エラーコード
        /// </summary>
        public const string ERR_CODE_604 = "604";
        /// <summary>
        /// エラーコード
        /// </summary>
        public const string ERR_CODE_605 = "605";
        /// <summary>
        /// エラーコード
        /// </summary>
        public const string ERR_CODE_606 = "606";
        /// <summary>
        /// エラーコード
        /// </summary>
        public const string ERR_CODE_607 = "607";
        /// <summary>
        /// エラーコード
        /// </summary>
        public const string ERR_CODE_608 = "608";
        /// <summary>
        /// エラーコード
        /// </summary>
        public const string ERR_CODE_609 = "609";
        /// <summary>
        /// エラーコード
        /// </summary>
        public const string ERR_CODE_610 = "610";
        /// <summary>
        /// エラーコード
        /// </summary>
        public const string ERR_CODE_612 = "612";
        /// <summary>
        /// エラーコード
        /// </summary>
        public const string ERR_CODE_999 = "999";

        /// <summary>
        /// エラーメッセージ
        /// </summary>
        public const string ERR_MSG_999 = "国保連合会での受付処理が正常に行えません。国保連合会へお問合せください。";
        /// <summary>
        /// エラーメッセージ
        /// </summary>
        public const string ERR_MSG_602 = "ソート順が不正です。";
        /// <summary>
        /// エラーメッセージ
        /// </summary>
        public const string ERR_MSG_607 = "通知内容コードが国保連合会の受付期間外です。";
        /// <summary>
        /// エラーメッセージ
        /// </summary>
        public const string ERR_MSG_608 = "不正な桁数のレコード、もしくは不正な改行コードが存在します。";
        /// <summary>
        /// エラーメッセージ
        /// </summary>
        public const string ERR_MSG_610 = "市町村コードが異なるレコードが存在します。";
        /// <summary>
        /// エラーメッセージ
        /// </summary>
        public const string ERR_MSG_612 = "管理レコードの作成年月日が不正、あるいは判定年月日より過去日です。";



        #region エラーリスト
        /// <summary>
        /// レコード区分（起動時エラー項目）
        /// </summary>
        public const string ITEM_TITLE_RECORDKBN = "レコード区分";
        /// <summary>
        /// 市町村コード（起動時エラー項目）
        /// </summary>
        public const string ITEM_TITLE_SHICYOSONCD = "市町村コード";
        /// <summary>
        /// 特別徴収義務者コード（起動時エラー項目）
        /// </summary>
        public const string ITEM_TITLE_GIMUSYACD = "特別徴収義務者コード";
        /// <summary>
        /// 通知内容コード（起動時エラー項目）
        /// </summary>
        public const string ITEM_TITLE_TSUCHICD = "通知内容コード";
        /// <summary>
        /// 　媒体コード（起動時エラー項目）
        /// </summary>
        public const string ITEM_TITLE_MEDIACD = "媒体コード";
        /// <summary>
        /// 特別徴収制度コード（起動時エラー項目）
        /// </summary>
        public const string ITEM_TITLE_SEIDOCD = "特別徴収制度コード";
        /// <summary>
        /// 作成年月日（起動時エラー項目）
        /// </summary>
        public const string ITEM_TITLE_CREATEDATE = "作成年月日";
        /// <summary>
        /// 予備（４７９桁）（起動時エラー項目）
        /// </summary>
        public const string ITEM_TITLE_YOBI479 = "予備（４７９桁）";
        /// <summary>
        /// 予備（４３７桁）（起動時エラー項目）
        /// </summary>
        public const string ITEM_TITLE_YOBI437 = "予備（４３７桁）";
        /// <summary>
        /// 予備（１桁）（起動時エラー項目）
        /// </summary>
        public const string ITEM_TITLE_YOBI1 = "予備（１桁）";
        /// <summary>
        /// 基礎年金番号（起動時エラー項目）
        /// </summary>
        public const string ITEM_TITLE_NENKINNO = "基礎年金番号";
        /// <summary>
        /// 年金コード（起動時エラー項目）
        /// </summary>
        public const string ITEM_TITLE_NENKINCD = "年金コード";
        /// <summary>
        /// 予備（３桁）
        /// </summary>
        public const string ITEM_TITLE_YOBI3 = "予備（３桁）";
        /// <summary>
        /// 生年月日
        /// </summary>
        public const string ITEM_TITLE_BIRTHDAY = "生年月日";
        /// <summary>
        /// 性別
        /// </summary>
        public const string ITEM_TITLE_SEX = "性別";
        /// <summary>
        /// 氏名（カナ）
        /// </summary>
        public const string ITEM_TITLE_NAMEK = "氏名（カナ）";
        /// <summary>
        /// 氏名（漢字）
        /// </summary>
        public const string ITEM_TITLE_NAMEC = "氏名（漢字）";
        /// <summary>
        /// シフトコード（氏名）
        /// </summary>
        public const string ITEM_TITLE_SHIFTCD_N = "シフトコード（氏名）";
        /// <summary>
        /// 郵便番号（住所）
        /// </summary>
        public const string ITEM_TITLE_YUBINNO = "郵便番号";
        /// <summary>
        /// 住所（カナ）
        /// </summary>
        public const string ITEM_TITLE_ADDRESSK = "住所（カナ）";
        /// <summary>
        /// 住所（漢字）
        /// </summary>
        public const string ITEM_TITLE_ADDRESSC = "住所（漢字）";
        /// <summary>
        /// シフトコード（住所）
        /// </summary>
        public const string ITEM_TITLE_SHIFTCD_A = "シフトコード（住所）";
        /// <summary>
        /// 各種区分
        /// </summary>
        public const string ITEM_TITLE_KAKUSYUKBN = "各種区分";
        /// <summary>
        /// 処理結果
        /// </summary>
        public const string ITEM_TITLE_SHORIKEKKA = "処理結果";
        /// <summary>
        /// 予備（１桁）
        /// </summary>
        public const string ITEM_TITLE_YOBI = "予備";
        /// <summary>
        /// 各種年月日
        /// </summary>
        public const string ITEM_TITLE_KAKUSYUDATE = "各種年月日";
        /// <summary>
        /// 各種金額欄／金額１
        /// </summary>
        public const string ITEM_TITLE_KAKUSYUKIN1 = "各種金額欄／金額１";
        /// <summary>
        /// 各種金額欄／金額２
        /// </summary>
        public const string ITEM_TITLE_KAKUSYUKIN2 = "各種金額欄／金額２";
        /// <summary>
        /// 各種金額欄／金額３
        /// </summary>
        public const string ITEM_TITLE_KAKUSYUKIN3 = "各種金額欄／金額３";
        /// <summary>
        /// 後期移管コード
        /// </summary>
        public const string ITEM_TITLE_KOKIIKANCD = "後期移管コード";
        /// <summary>
        /// 年金証書番号（共済）
        /// </summary>
        public const string ITEM_TITLE_NSYOUSYONO = "年金証書番号（共済）";
        /// <summary>
        /// 合計件数
        /// </summary>
        public const string ITEM_TITLE_GOUKEI = "合計件数";
        /// <summary>
        /// ファイル名
        /// </summary>
        public const string ITEM_TITLE_FILENAME = "ファイル名";
        /// <summary>
        /// 構成エラー(608エラー文言)
        /// </summary>
        public const string ITEM_TITLE_KOUSEIERR = "構成エラー";
        /// <summary>
        /// 受入エラー(610エラー文言)
        /// </summary>
        public const string ITEM_TITLE_UKEIREERR = "受入エラー";
        /// <summary>
        /// 大量普通徴収の受付エラー項目
        /// </summary>
        public const string ITEM_TITLE_TAIRYOUCHO = "大量普通徴収";
        /// <summary>
        /// 606エラー文言
        /// </summary>
        public const string ITEM_TITLE_ERR606 = "";
        #endregion

        #region ログ出力
        /// <summary>
        /// DBエラー
        /// </summary>
        public const string LOG_MSG_DBERR = "データベース接続が不正です。";
        /// <summary>
        /// iniエラー
        /// </summary>
        public const string LOG_MSG_INIERR = "iniファイルが不正です。";
        /// <summary>
        /// 引数エラー
        /// </summary>
        public const string LOG_MSG_HIKIERR = "引数が不正です。";
        /// <summary>
        /// 件数エラー
        /// </summary>
        public const string LOG_MSG_KENERR = "件数が不正です。";
        /// <summary>
        /// 受付エラー
        /// </summary>
        public const string LOG_MSG_UKEERR = "受付チェックの戻り値が不正です。";
        /// <summary>
        /// 帳票エラー
        /// </summary>
        public const string LOG_MSG_PRTERR = "帳票出力結果が不正です。";
        /// <summary>
        /// 媒体コードエラー
        /// </summary>
        public const string LOG_MSG_MEDERR = "媒体コード取得の戻り値が不正です。";
        /// <summary>
        /// 都道府県エラー
        /// </summary>
        public const string LOG_MSG_PREFERR = "連合会名取得の戻り値が不正です。";

        /// <summary>
        /// 受付エラー
        /// </summary>
        public const string LOG_TITLE_UKE = "受付チェック結果";
        /// <summary>
        /// 件数エラー
        /// </summary>
        public const string LOG_TITLE_KEN = "件数チェック";
        /// <summary>
        /// 市町村コード一致エラー
        /// </summary>
        public const string LOG_TITLE_SCS = "市町村コード一致チェック";
        /// <summary>
        /// 引数エラー
        /// </summary>
        public const string LOG_TITLE_HIKI = "引数チェック";
        /// <summary>
        /// 引数エラー
        /// </summary>
        public const string LOG_TITLE_INI = "ini情報取得";
        /// <summary>
        /// 帳票エラー
        /// </summary>
        public const string LOG_TITLE_PRT = "帳票出力結果";
        /// <summary>
        /// 媒体エラー
        /// </summary>
        public const string LOG_TITLE_MEDIA = "媒体コード取得";
        /// <summary>
        /// 都道府県エラー
        /// </summary>
        public const string LOG_TITLE_PREF = "連合会名取得";
        #endregion

        #region 年月日
        /// <summary>
        /// 判定用年月（年）H1910
        /// </summary>
        public const string YM_H1910 = "2007";
        /// <summary>
        /// 判定用年月（年）H20
        /// </summary>
        public const string YM_H20 = "2008";
        /// <summary>
        /// 判定用年月（年）H21
        /// </summary>
        public const string YM_H21 = "2009";

        /// <summary>
        /// 判定用年月（月）01月
        /// </summary>
        public const string YM_0101 = "0101";
        /// <summary>
        /// 判定用年月（月）02月
        /// </summary>
        public const string YM_0201 = "0201";
        /// <summary>
        /// 判定用年月（月）03月
        /// </summary>
        public const string YM_0301 = "0301";
        /// <summary>
        /// 判定用年月（月）04月
        /// </summary>
        public const string YM_0401 = "0401";
        /// <summary>
        /// 判定用年月（月）05月
        /// </summary>
        public const string YM_0501 = "0501";
        /// <summary>
        /// 判定用年月（月）06月
        /// </summary>
        public const string YM_0601 = "0601";
        /// <summary>
        /// 判定用年月（月）06月
        /// </summary>
        public const string YM_0602 = "0602";
        /// <summary>
        /// 判定用年月（月）07月
        /// </summary>
        public const string YM_0701 = "0701";
        /// <summary>
        /// 判定用年月（月）08月
        /// </summary>
        public const string YM_0801 = "0801";
        /// <summary>
        /// 判定用年月（月）09月
        /// </summary>
        public const string YM_0901 = "0901";
        /// <summary>
        /// 判定用年月（月）10月
        /// </summary>
        public const string YM_1001 = "1001";
        /// <summary>
        /// 判定用年月（月）11月
        /// </summary>
        public const string YM_1101 = "1101";
        /// <summary>
        /// 判定用年月（月）12月
        /// </summary>
        public const string YM_1201 = "1201";

        /// <summary>
        /// 判定用年月（年月）2007年03月
        /// </summary>
        public const int DATE_200703 = 200703;
        /// <summary>
        /// 判定用年月（年月）2008年04月
        /// </summary>
        public const int DATA_200804 = 200804;
        /// <summary>
        /// 判定用年月（年月）2008年04月
        /// </summary>
        public const string STR_DATA_200804 = "200804";
        #endregion

        #region 受付日時取得

        /// <summary>
        /// スケジュール番号
        /// </summary>
        public const string SCHEDULENO = "[SCHEDULENO]";
        #endregion
        #endregion

        #region メッセージ
        /// <summary>
        /// 処理が異常終了しました
        /// </summary>
        public const string MSGID = "処理が異常終了しました。";
        /// <summary>
        /// 処理が開始しました
        /// </summary>
        public const string KCA_PROC_START = "処理が開始しました。";
        /// <summary>
        /// 処理が正常終了しました
        /// </summary>
        public const string KCA_PROC_END = "処理が正常終了しました。";
        /// <summary>
        /// 入力パラメータにエラーがあります
        /// </summary>
        public const string KCA_INPUT_PARAMETER = "入力パラメータにエラーがあります。";
        /// <summary>
        /// 入力パラメータの情報出力
        /// </summary>
        public const string KCA_INPUT_LOG = "";
        /// <summary>
        /// が存在しません
        /// </summary>
        public const string KCA_NOTFOUNDFILE = "が存在しません。";
        /// <summary>
        /// のOPENに失敗しました
        /// </summary>
        public const string KCA_FILEOPEN = "のOPENに失敗しました。";
        /// <summary>
        /// のCLOSEに失敗しました
        /// </summary>
        public const string KCA_FILECLOSE = "のCLOSEに失敗しました。";
        /// <summary>
        /// が作成できません
        /// </summary>
        public const string KCA_FILENOCREATE = "が作成できません。";
        /// <summary>
        /// 値取得に失敗しました
        /// </summary>
        public const string KCA_INIGETERROR = "からの値取得に失敗しました。";
        /// <summary>
        /// の値がありません
        /// </summary>
        public const string KCA_NODATA = "の値がありません。";
        #endregion

        #region
        /// <summary>
        /// エラーリスト最大ページ数（１ページ）
        /// </summary>
        public const int PAGE_MAX_LIST = 8;
        /// <summary>
        /// エラーリスト最大ページ数（１ページ）（／１／２判定）
        /// </summary>
        public const int PAGE_MAX_ERROR = 5;
        /// <summary>
        /// 改ページ一旦セーブ用定数
        /// </summary>
        public const int FAILE_COUNT_PLUS = 2;
        /// <summary>
        /// データの長さ500
        /// </summary>
        public const int DATA_LENGTH = 500;
        /// <summary>
        /// 一時ファイル名（PUC710エラーメッセージ用格納先）
        /// </summary>
        public const string TEMPFILENAME = "errorTemp.txt";
        /// <summary>
        /// 受付エラー件数
        /// </summary>
        public const int COUNT12000 = 12000;
        /// <summary>
        /// メッセージ
        /// </summary>
        public const string MESSAGE1 = "次のエラーは１００件以上発生しているため、１００件以降はエラーリストには表示されておりません。";
        /// <summary>
        /// メッセージ
        /// </summary>
        public const string MESSAGE5 = "受付チェックで集信可エラーのみのため、１／２判定チェックを行いました。１／２判定チェックにて警告またはエラーが発生しているため、次の集信可エラーの詳細はエラーリストには表示されておりません。";
        /// <summary>
        /// 出力xmlファイルパス
        /// </summary>
        public const string XML_FILE_PATH = @"\" + @"System\ChkErrXml" + @"\";
        /// <summary>
        /// ログファイルパス
        /// </summary>
        public const string LOG_FILE_PATH = @"\" + @"System\Log" + @"\";
        /// <summary>
        /// 中止フラグ
        /// </summary>
        public bool canceled = false;
        /// <summary>
        /// ログファイル名
        /// </summary>
        public const string LOG_FILE_NAME = "_PUC.log";

        /// <summary>
        /// P_UCheck.iniファイル
        /// </summary>
        public const string FILE_P_UCheck = @"\" + "P_UCheck.ini";

        /// <summary>
        /// スケジュールエラーフラグ
        /// </summary>
        public bool SCheduleChkErrFlg = false;
        /// <summary>
        /// 作成年月日エラーフラグ
        /// </summary>
        public bool CreateDateChkErrFlg = false;

        /// <summary>
        /// 受付チェックXMLの大枠 FileDb
        /// </summary>
        public struct fileDbData
        {
            /// <summary>
            /// 介護通知連番
            /// </summary>
            public int kaiSeqNo;
            /// <summary>
            /// 介護通知種別
            /// </summary>
            public string kaiType;
            /// <summary>
            /// 国保通知連番
            /// </summary>
            public int kokuSeqNo;
            /// <summary>
            /// 国保通知種別
            /// </summary>
            public string kokuType;
            /// <summary>
            /// 後期通知連番
            /// </summary>
            public int koukiSeqNo;
            /// <summary>
            /// 後期通知種別
            /// </summary>
            public string koukiType;
            /// <summary>
            /// 新規フラグ
            /// </summary>
            public string iZonFlg;
            /// <summary>
            /// 対象年齢層フラグ
            /// </summary>
            public string taiSyoFlg;
            /// <summary>
            /// 非対象年齢層フラグ
            /// </summary>
            public string hiTaiSyoFlg;
            /// <summary>
            /// 異動フラグ
            /// </summary>
            public string iDouFlg;
            /// <summary>
            /// 年金コードフラグ
            /// </summary>
            public string zeroFlg;
            /// <summary>
            /// 新規単独フラグ
            /// </summary>
            public string singleFlg;
            /// <summary>
            /// 異動件数
            /// </summary>
            public int fCount;
            /// <summary>
            /// 氏名住所件数
            /// </summary>
            public int kCount;
            /// <summary>
            /// 参照警告件数
            /// </summary>
            public int warCount;
            /// <summary>
            /// 依頼件数
            /// </summary>
            public int iraiCount;
            /// <summary>
            /// 金額件数
            /// </summary>
            public int kingakuCount;
            /// <summary>
            /// エラーリストカウント
            /// </summary>
            public int outCount;
            /// <summary>
            /// 100件以上エラー
            /// </summary>
            public string err100;
            /// <summary>
            /// 受付エラー件数合計
            /// </summary>
            public int iAll;
            /// <summary>
            /// 金額エラー合計
            /// </summary>
            public int iKin;
            /// <summary>
            /// 426エラー
            /// </summary>
            public bool err426;
            /// <summary>
            /// 436エラーフラグ
            /// </summary>
            public bool err436;
            /// <summary>
            /// 職権の処理年月判定フラグ
            /// </summary>
            public bool isDo;
            /// <summary>
            /// システム日付
            /// </summary>
            public string sysDate;
            /// <summary>
            /// 市町村別件数格納箱
            /// </summary>
            public Hashtable shichoson;
            /// <summary>
            /// 後期フラグ
            /// </summary>
            public string koukiFlg;
            /// <summary>
            /// 新規対象年齢件数
            /// </summary>
            public int iZonCount;
            /// <summary>
            /// 新規資格日数
            /// </summary>
            public int iNissu;
        }

        /// <summary>
        /// 受付チェックXMLの大枠 FileControlData
        /// </summary>
        public struct getControlData
        {
            /// <summary>
            /// データ属性
            /// </summary>
            public string DataType;
            /// <summary>
            /// ファイル名属性
            /// </summary>
            public string FileNameType;
            /// <summary>
            /// 保険者番号（市町村）
            /// </summary>
            public string MunicipalityCD;
            /// <summary>
            /// 媒体整理番号
            /// </summary>
            public string MediaNo;
            /// <summary>
            /// 作成年月日
            /// </summary>
            public string CreateDate;
            /// <summary>
            /// 保険者番号属性
            /// </summary>
            public string HokenNo;
            /// <summary>
            /// 媒体番号
            /// </summary>
            public string BaitaiNo;
            /// <summary>
            /// 受付ファイル総数
            /// </summary>
            public int FileRecordCount;
        }
        /// <summary>
        /// 受付チェックXMLの大枠 FileHeaderData
        /// </summary>
        public struct getHeaderData
        {
            /// <summary>
            /// 媒体コード
            /// </summary>
            public string MediaCD;
            /// <summary>
            /// 特別徴収義務者コード
            /// </summary>
            public string GimusyaCD;
            /// <summary>
            /// 特別徴収制度コード
            /// </summary>
            public string SeidoCD;

            /// <summary>
            /// トレーラーレコードの件数
            /// </summary>
            public int RecordCount;
            /// <summary>
            /// エラー項目リストの件数
            /// </summary>
            public int ErrItemCount;
            /// <summary>
            /// 正常レコード　件数
            /// </summary>
            public int NormalRecordCount;
            /// <summary>
            /// 異常レコード　件数
            /// </summary>
            public int ErrRecordCount;

            /// <summary>
            /// エラーコード
            /// </summary>
            public string ErrCode;
            /// <summary>
            /// エラーメッセージ
            /// </summary>
            public string ErrMsg;

            /// <summary>
            /// 受入エラーコード
            /// </summary>
            public string ErrCodeTsu;
            /// <summary>
            /// 受入認証エラーコード
            /// </summary>
            public string ErrMsgTsu;

            /// <summary>
            /// 連携受付年月日・時分
            /// </summary>
            public string ReceiveDate;
            /// <summary>
            /// 審査支払機関名
            /// </summary>
            public string PrefectureName;

            /// <summary>
            /// 受付エラー全件数
            /// </summary>
            public int iAll;

            /// <summary>
            /// 受入エラーコード２
            /// </summary>
            public string ErrCodeTsu2;
            /// <summary>
            /// 受入認証エラーコード２
            /// </summary>
            public string ErrMsgTsu2;

            /// <summary>
            /// 全件受付エラーフラグ
            /// </summary>
            public bool isZenken;
            /// <summary>
            /// 全件受付エラーフラグ
            /// </summary>
            public bool is6Err;
        }
        /// <summary>
        /// 受付チェックXMLの大枠 getListDataData
        /// </summary>
        public struct getListData
        {
            /// <summary>
            /// 通知内容コード
            /// </summary>
            public string TsuchiNaiyou;
            /// <summary>
            /// 通知ごとの作成件数
            /// </summary>
            public int CheckCount;
            /// <summary>
            /// 介護通知ごとの社保対象者該当件数
            /// </summary>
            public int RecordCount;
            /// <summary>
            /// 介護正常レコード件数
            /// </summary>
            public int NormalRecordCount;
            /// <summary>
            /// 介護異常レコード件数
            /// </summary>
            public int ErrRecordCount;
        }
        #endregion
    }
}
