/*
 * Scans a UTF-8 version file line by line, skipping "#" comment lines, and returns the second
 * field of the last line whose first field is exactly "YSASS-D". It returns "" when no such line
 * exists or reading fails.
 */
using log4net;
using System;
using System.Reflection;
using System.Text;
using System.IO;

namespace jp.co.belbefen.ysa.service.commons.utils
{
    public static class CsvUtil
    {
        //ロガー
        private static readonly ILog logger = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);
        
        //バーション情報ファイルから対象CSVの版数を取得する
        public static String ReadCsv(String filepath){

   	        const char DELIMITER = ',';     // 区切り文字カンマ設定
			const char COMMENT = '#';		// コメント標識「#」
            const String TARGETCSV = @"YSASS-D";
    
			StreamReader reader = null;     // 文字データ読込ストリーム設定
			
            String version = "";

			try{
				//文字コードをUTF-8としてCSVファイルを開く
				reader = new StreamReader(filepath,Encoding.GetEncoding(@"UTF-8"));
			
				while(!reader.EndOfStream){

              		String line = reader.ReadLine();
					// An empty line is skipped. A YSASS-D line without a comma throws at the index
					// below, ends in the catch and returns "".
					if(line.Length == 0) continue;
					switch(line[0]){
						case COMMENT:
							break;
						default:
							String[] csv_values = line.Split(DELIMITER);
							// The inner switch tests the same first field once per field, so the
							// result matches a single check.
							for(int i=0; i<csv_values.Length; i++){
                                switch(csv_values[0]){
	                            case TARGETCSV:
                                    // Later matching lines overwrite earlier ones; for example
                                    // "YSASS-D,2.1" yields "2.1".
                                    version = csv_values[1];
    				    		break;
                                }
							}
							break;
					}
				}
				reader.Close();
				logger.Debug("★★★★★★sadVersion:" + version + ":★★★★★★");
			}
			catch(Exception er){
				if(reader != null) reader.Close();
				logger.Debug(er);
				logger.Debug(@"ファイルオープン失敗:");
				// Callers get "" both for a missing file and for an absent entry.
				return @"";
			}
			return version;
        }
    }
}
